Imports BrimeBex
Imports Bricscad.ApplicationServices

''' <summary>Commons1's calls, behind the licence check (locked), with the stand-in as the host.</summary>
Public Class CommonsTests
	Implements IDisposable

	''' <summary>
	''' This is the host's active document, and it is Nothing once all documents are closed.
	''' </summary>
	Private ReadOnly Property Active As Document
		Get
			Return Application.DocumentManager.MdiActiveDocument
		End Get
	End Property

	''' <summary>Closes what a test left open in the host.</summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Every test shares the host's document list, so each test's documents are closed here.
		' Closing inside the loop works because the list is walked as a copy, and True closes
		' without saving.
		For Each doc As Document In Application.DocumentManager
			Commons1.CloseDrawing(doc, True)
		Next
	End Sub

	<Fact>
	Public Sub WrongPasswordLeavesTheLockOn()
		Commons1.OpenDrawing(Drawings.Make())
		' The document opened above stays active in the host, yet after a wrong password every
		' getter below gives Nothing or an empty name.
		Commons1.Activate("not the password")
		Assert.NotNull(Active)
		Assert.Null(Commons1.ThisDocument())
		Assert.Null(Commons1.ThisEditor())
		Assert.Null(Commons1.ThisDatabase())
		Assert.Null(Commons1.NewTrans())
		Assert.Equal("", Commons1.ThisFileName())
	End Sub

	<Fact>
	Public Sub ThisFileNameGivesTheDocumentNameInTheHostAndTheFilePathOfAHiddenDatabase()
		Dim opened As String = Drawings.Make(), hidden As String = Drawings.Make()
		' The path holds a "." segment. The host names the document by its full path, so
		' ThisFileName gives the plain path; a hidden database gives the path it was read from.
		Dim indirect As String = Path.Combine(Path.GetDirectoryName(opened), ".", Path.GetFileName(opened))
		Commons1.OpenDrawing(indirect)
		Assert.Equal(opened, Commons1.ThisFileName(Active.Database))
		Assert.Equal(hidden, Commons1.ThisFileName(Commons1.OpenDwgAsHiddenDatabase(hidden)))
	End Sub

	<Fact>
	Public Sub OpenDrawingOpensEachDrawingInTheHostReadOnlyWhenAsked()
		Dim first As String = Drawings.Make(), second As String = Drawings.Make()
		' A successful open returns Nothing.
		Assert.Null(Commons1.OpenDrawing(first))
		Assert.Null(Commons1.OpenDrawing(second, True))
		Dim docs As List(Of Document) = Application.DocumentManager.Cast(Of Document).ToList()
		' Documents are listed in the order they were opened, and the last one opened becomes
		' active.
		Assert.Equal({first, second}, docs.Select(Function(d) d.Name))
		Assert.False(docs(0).IsReadOnly)
		Assert.True(docs(1).IsReadOnly)
		Assert.Same(docs(1), Active)
	End Sub

	<Fact>
	Public Sub SaveDrawingSavesTheDocument()
		Commons1.OpenDrawing(Drawings.Make())
		Dim doc As Document = Active
		Commons1.SaveDrawing(doc)
		Assert.True(doc.Saved)
		Assert.Same(doc, Active)
	End Sub

	<Fact>
	Public Sub CloseDrawingSavesUnlessDiscardSave()
		Commons1.OpenDrawing(Drawings.Make())
		Dim kept As Document = Active
		Commons1.OpenDrawing(Drawings.Make())
		Dim discarded As Document = Active
		' True discards the save, and the active document falls back to the last other open one.
		Commons1.CloseDrawing(discarded, True)
		Assert.False(discarded.Saved)
		Assert.Same(kept, Active)
		' False saves before closing; with nothing left open, there is no active document.
		Commons1.CloseDrawing(kept, False)
		Assert.True(kept.Saved)
		Assert.Null(Active)
		Assert.Empty(Application.DocumentManager)
	End Sub

	<Fact>
	Public Sub OpenDwgAsHiddenDatabaseReadsAFileThatIsNotOpenThroughEitherBranch()
		Commons1.OpenDrawing(Drawings.Make())
		' The second file takes the library's DxfIn extension in lower case, so both reading
		' branches run.
		For Each file As String In {Drawings.Make(), Drawings.Make(Drawings.DxfInExtension().ToLower())}
			Dim doc As Document = Active
			' doc goes in as the active document and comes back Nothing, since this file isn't
			' open in the host.
			Dim data As Teigha.DatabaseServices.Database = Commons1.OpenDwgAsHiddenDatabase(file, doc)
			Assert.Null(doc)
			Assert.Equal(file, data.Filename)
			Assert.False(data.BlockTableId.IsNull)
		Next
	End Sub

	<Fact>
	Public Sub OpenDwgAsHiddenDatabaseGivesTheDatabaseOfTheDocumentOpenUnderTheNameInAnyCase()
		Dim file As String = Drawings.Make()
		Commons1.OpenDrawing(file)
		Dim doc As Document = Nothing
		' The upper-cased path still matches the open document's name, so its own database and
		' document come back instead of a new read.
		Assert.Same(Active.Database, Commons1.OpenDwgAsHiddenDatabase(file.ToUpper(), doc))
		Assert.Same(Active, doc)
	End Sub

	<Fact>
	Public Sub OpenDwgAsHiddenDatabaseRaisesError2411ForAMissingFile()
		Try
			Commons1.OpenDwgAsHiddenDatabase(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".dwg"))
		Catch ex As Exception
			' A missing file surfaces as an exception whose Err.Number is 2411.
			Assert.Equal(2411, Err.Number)
			Return
		End Try
		Assert.True(False, "no error was raised")
	End Sub

	<Fact>
	Public Sub CountObjectsCountsAnyEnumerable()
		Commons1.OpenDrawing(Drawings.Make())
		Commons1.OpenDrawing(Drawings.Make())
		Assert.Equal(2L, Commons1.Count_Objects(Application.DocumentManager))
		' The count is a Long, and an empty sequence gives 0.
		Assert.Equal(0L, Commons1.Count_Objects(New Object() {}))
	End Sub
End Class
