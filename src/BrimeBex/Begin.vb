Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports System.IO
Imports LookupStrings


Namespace BrimeBex
Public Class Commons1
	''' <summary>
	''' Set only by Activate when the password matches. A mismatch leaves it unchanged, and nothing
	''' here clears it, so once unlocked it stays unlocked.
	''' </summary>
	Friend Shared IsUnlocked As Boolean
	''' <summary>
	''' Activate Engine
	''' </summary>
	Public Shared Sub Activate(Password As String)
		If Password = StringTable.GetString0() Then IsUnlocked = True
	End Sub
	''' <summary>
	''' Thực hiện lệnh cho Document hiện hành
	''' </summary>
	Public Shared Function ThisDocument() As Bricscad.ApplicationServices.Document
		If IsUnlocked = False Then Return Nothing
		Return Application.DocumentManager.MdiActiveDocument ''Trả về Dwg đang thao tác
	End Function
	''' <summary>
	''' Editor hiện hành
	''' </summary>
	Public Shared Function ThisEditor() As Editor
		Try
			' ThisDocument returns Nothing while locked or when no drawing is active; the
			' resulting exception becomes Nothing here.
			Return ThisDocument.Editor
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Thực hiện lệnh cho Database hiện hành
	''' </summary>
	Public Shared Function ThisDatabase() As Database
		If IsUnlocked = False Then Return Nothing
		Try
			Return ThisDocument.Database   'Trả về Database đang thao tác 
		Catch ex As Exception
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Tên file Dwg
	''' </summary>
	Public Shared Function ThisFileName(Optional data As Database = Nothing) As String
		' Falls back to the active database, and returns an empty string when locked or when no
		' database is open.
		If data Is Nothing Then
			data = ThisDatabase()
		End If
		If data Is Nothing Then Return ""
		' A database open in the editor reports its document name. A hidden database has no
		' document, so it reports its file path.
		For Each doc As Document In Application.DocumentManager
			If doc.Database = data Then
				Return doc.Name 'Tên hiển thị file
			End If
		Next
		Return data.Filename 'Đường dẩn file dwg
	End Function
	''' <summary>
	''' Mở 1 file *.dwg
	''' </summary>
	''' <param name="dwgpath">đường dẩn file .dwg</param>
	''' <param name="AsReadOnly">Có cho mở ở chế độ Read-Only hay không</param>
	''' <returns>Document trả về</returns>
	''' <remarks>Nếu đã mở rồi thì trả về Document đang mở</remarks>
	Public Shared Function OpenDrawing(dwgpath As String,
				   Optional AsReadOnly As Boolean = False) As Bricscad.ApplicationServices.Document
		' Returns whichever document is active after the open call, not a lookup by path, and
		' Nothing while locked.
		Application.AcadApplication.Documents.Open(dwgpath, AsReadOnly)
		Return ThisDocument()
	End Function

	''' <summary>
	''' Thao tác đóng file Dwg
	''' </summary>
	''' <param name="doc">Dwg cần đóng</param>
	''' <param name="DiscardSave">Nếu <c>True</c> đóng không lưu; ngược lại thì lưu.</param>
	Public Shared Sub CloseDrawing(doc As Document,
		DiscardSave As Boolean)
		' The close call takes a save flag, hence the negation.
		doc.AcadDocument.Close(Not DiscardSave)
	End Sub

	''' <summary>
	''' Thao tác lưu file Dwg
	''' </summary>
	''' <param name="doc">Dwg cần lưu</param>
	Public Shared Sub SaveDrawing(doc As Document)
		doc.AcadDocument.Save()
	End Sub


	''' <summary>
	''' Bắt đầu thao tác với một Transaction mới
	''' </summary>
	''' <param name="data">Database mà bạn muốn tạo Transaction. Nếu chỉ định là Nothing thì mặc định tạo Transaction của Database đang mở</param>
	''' <returns>Transaction mới</returns>
	Public Shared Function NewTrans(Optional data As Database = Nothing) As Transaction
		If IsUnlocked = False Then Return Nothing
		' The database must resolve to something. With no active drawing, StartTransaction is
		' called on Nothing and throws. The caller owns the transaction and must dispose it.
		If data Is Nothing Then data = ThisDatabase()
		Return data.TransactionManager.StartTransaction()
	End Function

	''' <summary>
	''' Mở một file *.dwg vào một Database ảo (là Database không xuất hiện trên màn hình, tương ứng với DocumentCollectionClass.AddDocument toàn phần). Thuận lợi nhất là kiểm tra file dwg, lấy thông số định nghĩa.
	''' </summary>
	''' <param name="dwgPath">file Dwg muốn mở vào Database ảo</param>
	''' <param name="doc">Document đang mở của file Dwg, nếu có</param>
	''' <returns>Database trả về. Nếu Dwg là file đã mở trong màn hình thì sẽ trả về Database của Dwg đó.</returns>
	Public Shared Function OpenDwgAsHiddenDatabase(dwgPath As String, Optional ByRef doc As Document = Nothing) As Database
		' No default drawing and no document: the database only receives a file read into memory.
		Dim data As New Database(False, True)
		Try
			' Matching is by case-insensitive name, and the ByRef doc then holds the open
			' document. It is Nothing when the file is read from disk instead.
			For Each doc In Application.DocumentManager
				If doc.Name.ToLower = dwgPath.ToLower Then
					data.Dispose()
					data = doc.Database
					Return data
				End If
			Next
			doc = Nothing
			' The extension is upper-cased before the Like test, so the pattern must be in upper
			' case.
			If Path.GetExtension(dwgPath).ToUpper Like StringTable.GetString6() Then
				'1. Tạo tên mới cho file tạm
				Dim tmpFile As String = Path.GetTempFileName()
				data.DxfIn(dwgPath, tmpFile)
				'2. Xóa file *.tmp
				File.Delete(tmpFile)
			Else
				' Shared read lets the file stay open elsewhere while it is read.
				data.ReadDwgFile(dwgPath, FileOpenMode.OpenForReadAndAllShare, False, "")
			End If
			' Loads everything and releases the file, so the database stays usable afterwards.
			data.CloseInput(True)
			data.RetainOriginalThumbnailBitmap = True

			Return data
		Catch ex As Exception
			' Err.Raise throws, so callers get error 2411 rather than Nothing, and the original
			' exception is not passed on.
			data.Dispose()
			Err.Raise(2411, , StringTable.GetString7())
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Late-bound count of any enumerable; an empty one gives 0.
	''' </summary>
	Public Shared Function Count_Objects(ObjectCollection) As Long
		Dim r As Long = 0
		For Each itm In ObjectCollection
			r += 1
		Next
		Return r
	End Function
End Class


''' <summary>
''' Wraps a database and a transaction supplied by the caller, who keeps ownership of both. Every
''' lookup except Layers opens through that transaction, so it must still be active.
''' </summary>
Public Class AcadDrawing
	Dim _db As Database
	Dim _tr As Transaction
	Sub New(inidata As Database, initran As Transaction)
		_db = inidata
		_tr = initran
	End Sub
	ReadOnly Property Database As Database
		Get
			Return _db
		End Get
	End Property
	ReadOnly Property Transaction As Transaction
		Get
			Return _tr
		End Get
	End Property
	ReadOnly Property Document As Document
		Get
			' Nothing for a hidden database.
			For Each doc As Document In Application.DocumentManager
				If doc.Database = _db Then
					Return doc
				End If
			Next
			Return Nothing
		End Get
	End Property
	''' <summary>
	''' Lấy collecion của tất cả các Layout có trong bản vẽ, bao gồm cả Model không
	''' </summary>
	Public Function Layouts(Optional OpenMode As OpenMode = OpenMode.ForRead) As DBDictionary
		Return _tr.GetObject(_db.LayoutDictionaryId, OpenMode)
	End Function
	''' <summary>
	''' Layout mà User đang thao tác xuất hiện trên màn hình
	''' </summary>
	Public Function CurLayout(Optional OpenMode As OpenMode = OpenMode.ForRead) As Layout
		Dim lout As Layout

		' On the Model tab this is the model space layout. Otherwise the paper space viewport,
		' when present, leads to its layout.
		If Database.TileMode Then
			lout = _tr.GetObject(ModelSpace(OpenMode.ForRead).LayoutId, OpenMode.ForRead)
			Return lout
		End If
		If Database.PaperSpaceVportId.IsNull Then
			Dim currentSpace As BlockTableRecord = _tr.GetObject(Database.CurrentSpaceId, OpenMode.ForRead)
			lout = _tr.GetObject(currentSpace.LayoutId, OpenMode.ForRead)
		Else
			Dim vp As Viewport = _tr.GetObject(Database.PaperSpaceVportId, OpenMode.ForRead)
			Dim pp As BlockTableRecord = _tr.GetObject(vp.BlockId, OpenMode.ForRead)
			lout = _tr.GetObject(pp.LayoutId, OpenMode.ForRead)
		End If
		Return lout
	End Function

	''' <summary>
	''' Inpace mà User đang thao tác
	''' </summary>
	Public Function CurSpace(Optional OpenMode As OpenMode = OpenMode.ForRead) As BlockTableRecord
		If _db Is Nothing Then Return Nothing
		Dim ms As BlockTableRecord = ModelSpace(OpenMode)
		If _db.TileMode Then
			Return ms
		End If
		Dim lout As Layout = CurLayout(OpenMode.ForRead)
		' Viewport 1 is the paper space viewport itself. A higher number means a model space
		' viewport is active, so model space is returned.
		If CType(_tr.GetObject(lout.CurrentViewportId, OpenMode.ForRead), Viewport).Number > 1 Then
			Return ms
		End If
		Return _tr.GetObject(_db.CurrentSpaceId, OpenMode)
	End Function
	''' <summary>
	''' Trả về Modelspace của Database đang mở
	''' </summary>
	Public Function ModelSpace(Optional OpenMode As OpenMode = OpenMode.ForRead) As BlockTableRecord
		If _db Is Nothing Then Return Nothing
		' The block table is always opened for read; only the record gets the requested mode.
		Dim modid As ObjectId = Blocks(OpenMode.ForRead)(BlockTableRecord.ModelSpace)
		Return _tr.GetObject(modid, OpenMode)
	End Function
	''' <summary>
	''' Trả về Block Table của Database đang thao tác
	''' </summary>
	Public Function Blocks(Optional openmode As OpenMode = OpenMode.ForRead) As BlockTable
		If _db Is Nothing Then Return Nothing
		Return _tr.GetObject(_db.BlockTableId, openmode)
	End Function

	''' <summary>
	''' Trả về danh sách Layer (Lớp) của Database hiện hành
	''' </summary>
	Public Function Layers(Optional Mode As OpenMode = OpenMode.ForRead) As LayerTable
		' Opens through the id, which uses the top transaction of the database's manager rather
		' than the stored one.
		Return _db.LayerTableId.GetObject(Mode)
	End Function

	''' <summary>
	''' Tập hợp các TextStyle của Database hiện hành
	''' </summary>
	Public Function TextStyles(Optional Mode As OpenMode = OpenMode.ForRead) As TextStyleTable
		Return _tr.GetObject(_db.TextStyleTableId, Mode)
	End Function
	''' <summary>
	''' Tập hợp các DimStyle của Database hiện hành
	''' </summary>
	Public Function DimStyles(Optional Mode As OpenMode = OpenMode.ForRead) As DimStyleTable
		Return _tr.GetObject(_db.DimStyleTableId, Mode)
	End Function

	''' <summary>
	''' Kích thước cao Text của Dim hiện hành
	''' </summary>
	Public Function CurrentDimTextSize() As Double
		' Example: a non-annotative style on the Model tab with annotation scale 1:100 (Scale
		' 0.01) and Dimtxt 2.5 gives 100 × 2.5 = 250. A text style with a fixed height returns
		' that height unscaled.
		Dim dimstyle As DimStyleTableRecord = _tr.GetObject(Database.Dimstyle, OpenMode.ForRead)
		Dim anno As Double
		Try
			If dimstyle.Annotative = AnnotativeStates.False Then
				If Database.TileMode Then
					anno = 1 / Database.Cannoscale.Scale
				Else
					anno = 1
				End If
			Else
				anno = Database.Dimscale
			End If

		Catch ex As Exception
			' If the annotative check fails, Dimscale is used.
			anno = Database.Dimscale
		End Try
		' The text style and Dimtxt come from the database header, not from the dim style record.
		Dim tsty As TextStyleTableRecord = _tr.GetObject(_db.Dimtxsty, OpenMode.ForRead)
		Dim txt As Double
		txt = tsty.TextSize
		If txt = 0 Then
			txt = _db.Dimtxt
		Else
			anno = 1
		End If
		' A zero factor falls back to 1, so the result is never scaled to 0.
		If anno = 0 Then anno = 1
		Return anno * txt
	End Function

End Class

End Namespace
