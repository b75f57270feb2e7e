Imports BrimeBex
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

''' <summary>AcadDrawing's lookups on a drawing read into a hidden database, through the caller's transaction.</summary>
Public Class AcadDrawingTests
	''' <summary>
	''' xUnit builds a new instance for each test, so each test reads its own fresh drawing into a
	''' hidden database.
	''' </summary>
	Private ReadOnly Data As Database = Commons1.OpenDwgAsHiddenDatabase(Drawings.Make())

	<Fact>
	Public Sub OpensTheTablesOfItsDatabase()
		Using tr As Transaction = Data.TransactionManager.StartTransaction()
			Dim drawing As New AcadDrawing(Data, tr)
			' A hidden database belongs to no host document, so Document is Nothing; once the
			' drawing is open in the host, the document is found.
			Assert.Null(drawing.Document)
			Assert.NotNull(drawing.Layouts())
			Assert.NotNull(drawing.Layers())
			Assert.NotNull(drawing.TextStyles())
			Assert.NotNull(drawing.DimStyles())
			Assert.Same(tr.GetObject(Data.CurrentSpaceId, OpenMode.ForRead), drawing.ModelSpace())
		End Using
		Commons1.OpenDrawing(Drawings.Make())
		Dim doc As Document = Application.DocumentManager.MdiActiveDocument
		Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
			Assert.Same(doc, New AcadDrawing(doc.Database, tr).Document)
		End Using
		' True closes without saving and takes the document out of the host list that all tests
		' share.
		Commons1.CloseDrawing(doc, True)
	End Sub

	<Fact>
	Public Sub CurLayoutAndCurSpaceFollowTheTabAndTheViewport()
		Using tr As Transaction = Data.TransactionManager.StartTransaction()
			Dim drawing As New AcadDrawing(Data, tr)
			Dim model As BlockTableRecord = drawing.ModelSpace()
			Assert.Same(tr.GetObject(model.LayoutId, OpenMode.ForRead), drawing.CurLayout())
			Assert.Same(model, drawing.CurSpace())

			' With TileMode off, the expected layout is reached through the paper space viewport's
			' block and then that block's LayoutId.
			Data.TileMode = False
			Dim vport As Viewport = tr.GetObject(Data.PaperSpaceVportId, OpenMode.ForRead)
			Dim paper As BlockTableRecord = tr.GetObject(vport.BlockId, OpenMode.ForRead)
			Dim paperLayout As Layout = tr.GetObject(paper.LayoutId, OpenMode.ForRead)
			Assert.Same(paperLayout, drawing.CurLayout())
			Assert.Same(paper, drawing.CurSpace())

			' With PaperSpaceVportId cleared, the number change below can reach CurSpace only
			' through the layout's CurrentViewportId; a current viewport numbered 2 gives model
			' space.
			Data.PaperSpaceVportId = Nothing
			Assert.Same(paperLayout, drawing.CurLayout())
			vport.Number = 2
			Assert.Same(model, drawing.CurSpace())
		End Using
	End Sub

	<Fact>
	Public Sub CurrentDimTextSizeFollowsTheStyleTheTabAndTheScales()
		Using tr As Transaction = Data.TransactionManager.StartTransaction()
			Dim drawing As New AcadDrawing(Data, tr)
			Data.Dimtxt = 2.5
			Data.Dimscale = 4
			Data.Cannoscale.Scale = 0.01
			' In model space with an annotation scale, the size is 2.5 / 0.01 = 250, and Dimscale
			' 4 plays no part.
			Assert.Equal(250, drawing.CurrentDimTextSize(), 6)
			Data.Cannoscale = Nothing
			' Without an annotation scale, the size is Dimtxt × Dimscale = 2.5 × 4 = 10.
			Assert.Equal(10, drawing.CurrentDimTextSize(), 6)
			Data.TileMode = False
			' In paper space with a non-annotative style, the size is plain Dimtxt, 2.5.
			Assert.Equal(2.5, drawing.CurrentDimTextSize(), 6)

			Dim dimStyle As DimStyleTableRecord = tr.GetObject(Data.Dimstyle, OpenMode.ForWrite)
			dimStyle.Annotative = AnnotativeStates.True
			' An annotative style in paper space brings Dimscale back: 2.5 × 4 = 10.
			Assert.Equal(10, drawing.CurrentDimTextSize(), 6)
			Data.Dimscale = 0
			' A Dimscale of 0 isn't multiplied in, so the size stays 2.5.
			Assert.Equal(2.5, drawing.CurrentDimTextSize(), 6)

			Dim textStyle As TextStyleTableRecord = tr.GetObject(Data.Dimtxsty, OpenMode.ForWrite)
			textStyle.TextSize = 3
			Data.Dimscale = 4
			' A nonzero height on the dim text style wins over Dimtxt and Dimscale: 3.
			Assert.Equal(3, drawing.CurrentDimTextSize(), 6)
		End Using
	End Sub
End Class
