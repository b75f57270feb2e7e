Imports BrimeBex
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

''' <summary>
''' Example: uses the library as a plug-in does, with the stand-in in stubs/ playing the host.
''' Arguments: the password, then one or more drawing paths.
''' </summary>
Module Program
	Sub Main(args As String())
		' The first argument is the password for Activate; every later argument is a drawing path.
		Commons1.Activate(args(0))
		Dim paths As String() = args.Skip(1).ToArray()
		For Each file As String In paths
			Try
				' Failures are read back from Err, which the Catch fills with the library's error
				' number and text.
				Commons1.OpenDrawing(file)
			Catch ex As Exception
				Console.WriteLine(file & ": error " & Err.Number & ": " & Err.Description)
			End Try
		Next
		Dim active As Document = Commons1.ThisDocument()
		' ThisDocument gives Nothing while the library is locked, hence the check.
		Console.WriteLine("ThisDocument: " & If(active Is Nothing, "Nothing", active.Name))
		For Each doc As Document In Application.DocumentManager
			Console.WriteLine("Open: " & Commons1.ThisFileName(doc.Database))
		Next
		For Each file As String In paths
			Try
				Dim data As Database = Commons1.OpenDwgAsHiddenDatabase(file)
				' NewTrans gives Nothing while locked, so the If falls back to a transaction
				' started directly on the database.
				Using tr As Transaction = If(Commons1.NewTrans(data), data.TransactionManager.StartTransaction())
					Dim drawing As New AcadDrawing(data, tr)
					Console.WriteLine(file & ": model space current: " & (drawing.CurSpace() Is drawing.ModelSpace()) &
						", dim text size: " & drawing.CurrentDimTextSize())
				End Using
			Catch ex As Exception
				Console.WriteLine(file & ": error " & Err.Number & ": " & Err.Description)
			End Try
		Next
		Console.WriteLine("Documents open: " & Commons1.Count_Objects(Application.DocumentManager))
		' An array is taken so that docs(0) can be indexed and so that closing inside the loop
		' doesn't change what is walked.
		Dim docs As Document() = Application.DocumentManager.Cast(Of Document).ToArray()
		If docs.Length > 0 Then Commons1.SaveDrawing(docs(0))
		For Each doc As Document In docs
			' True discards changes, so only docs(0), saved above, is saved.
			Commons1.CloseDrawing(doc, True)
		Next
	End Sub
End Module
