' Stand-in of the host CAD system's database API, not the host: only the members that src/ calls,
' plus the setters a caller needs to set a drawing up. It keeps the drawing's objects in memory and
' parses no drawing format: a file that can be read gets the content of a new empty drawing.
Namespace Teigha.DatabaseServices
	Public Enum OpenMode
		ForRead
		ForWrite
	End Enum

	Public Enum FileOpenMode
		OpenForReadAndAllShare
	End Enum

	Public Enum AnnotativeStates
		[False]
		[True]
	End Enum

	Public Structure ObjectId
		Friend ReadOnly Target As DBObject

		Friend Sub New(target As DBObject)
			Me.Target = target
		End Sub

		Public ReadOnly Property IsNull As Boolean
			Get
				Return Target Is Nothing
			End Get
		End Property

		''' <summary>Opens the object through the top transaction of its database.</summary>
		Public Function GetObject(mode As OpenMode) As DBObject
			Dim top As Transaction = Target.Database.TransactionManager.TopTransaction
			If top Is Nothing Then Throw New InvalidOperationException("No transaction is active.")
			Return top.GetObject(Me, mode)
		End Function
	End Structure

	Public MustInherit Class DBObject
		Public ReadOnly Property Database As Database
		Public ReadOnly Property ObjectId As ObjectId

		Friend Sub New(db As Database)
			_Database = db
			_ObjectId = New ObjectId(Me)
		End Sub
	End Class

	Public Class DBDictionary
		Inherits DBObject
		Friend ReadOnly Entries As New Dictionary(Of String, ObjectId)

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class SymbolTable
		Inherits DBObject
		Private ReadOnly Records As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub

		Default Public ReadOnly Property Item(name As String) As ObjectId
			Get
				Return Records(name)
			End Get
		End Property

		Friend Function Add(name As String, record As DBObject) As ObjectId
			Records(name) = record.ObjectId
			Return record.ObjectId
		End Function
	End Class

	Public Class BlockTable
		Inherits SymbolTable
		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class LayerTable
		Inherits SymbolTable
		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class TextStyleTable
		Inherits SymbolTable
		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class DimStyleTable
		Inherits SymbolTable
		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class BlockTableRecord
		Inherits DBObject
		Public Shared ReadOnly ModelSpace As String = "*Model_Space"
		Public Property LayoutId As ObjectId

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class Layout
		Inherits DBObject
		Public Property CurrentViewportId As ObjectId

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class Viewport
		Inherits DBObject
		Public Property BlockId As ObjectId
		Public Property Number As Integer

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class TextStyleTableRecord
		Inherits DBObject
		Public Property TextSize As Double

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class DimStyleTableRecord
		Inherits DBObject
		Public Property Annotative As AnnotativeStates

		Friend Sub New(db As Database)
			MyBase.New(db)
		End Sub
	End Class

	Public Class AnnotationScale
		Public Property Scale As Double
	End Class

	Public Class Transaction
		Implements IDisposable
		Private ReadOnly Manager As TransactionManager
		Private Disposed As Boolean

		Friend Sub New(manager As TransactionManager)
			Me.Manager = manager
		End Sub

		''' <summary>Returns the object that the id names; fails once the transaction is disposed.</summary>
		Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
			If Disposed Then Throw New ObjectDisposedException("Transaction")
			Return id.Target
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			Disposed = True
			Manager.Started.Remove(Me)
		End Sub
	End Class

	Public Class TransactionManager
		Friend ReadOnly Started As New List(Of Transaction)

		Friend ReadOnly Property TopTransaction As Transaction
			Get
				Return Started.LastOrDefault()
			End Get
		End Property

		Public Function StartTransaction() As Transaction
			Started.Add(New Transaction(Me))
			Return TopTransaction
		End Function
	End Class

	Public Class Database
		Implements IDisposable
		Public ReadOnly Property TransactionManager As New TransactionManager
		Public ReadOnly Property Filename As String = ""
		Public Property RetainOriginalThumbnailBitmap As Boolean
		Public ReadOnly Property LayoutDictionaryId As ObjectId
		Public ReadOnly Property BlockTableId As ObjectId
		Public ReadOnly Property LayerTableId As ObjectId
		Public ReadOnly Property TextStyleTableId As ObjectId
		Public ReadOnly Property DimStyleTableId As ObjectId
		Public Property TileMode As Boolean
		Public Property PaperSpaceVportId As ObjectId
		Public Property Dimstyle As ObjectId
		Public Property Dimtxsty As ObjectId
		Public Property Dimtxt As Double
		Public Property Dimscale As Double
		Public Property Cannoscale As AnnotationScale
		Private ModelSpaceId, PaperSpaceId As ObjectId

		''' <summary>With buildDefaultDrawing the database holds a new empty drawing; else it stays empty until a file is read.</summary>
		Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
			If buildDefaultDrawing Then BuildEmptyDrawing()
		End Sub

		Public Shared Operator =(a As Database, b As Database) As Boolean
			Return a Is b
		End Operator

		Public Shared Operator <>(a As Database, b As Database) As Boolean
			Return a IsNot b
		End Operator

		''' <summary>Model space while TileMode is on, else paper space.</summary>
		Public ReadOnly Property CurrentSpaceId As ObjectId
			Get
				Return If(TileMode, ModelSpaceId, PaperSpaceId)
			End Get
		End Property

		Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
			File.ReadAllBytes(fileName)
			BuildEmptyDrawing()
			_Filename = fileName
		End Sub

		Public Sub DxfIn(fileName As String, logFilename As String)
			File.ReadAllText(fileName)
			BuildEmptyDrawing()
			_Filename = fileName
		End Sub

		''' <summary>The files are read whole, so nothing stays open.</summary>
		Public Sub CloseInput(closeFile As Boolean)
		End Sub

		''' <summary>The stand-in holds no native resources, so there is nothing to release.</summary>
		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

		''' <summary>Block table with model and paper space, a layout for each, a paper space viewport, the
		''' layer, text style and dim style tables with their current records, and the header values.</summary>
		Private Sub BuildEmptyDrawing()
			Dim blocks As New BlockTable(Me), layouts As New DBDictionary(Me)
			Dim model As New BlockTableRecord(Me), paper As New BlockTableRecord(Me)
			Dim modelLayout As New Layout(Me), paperLayout As New Layout(Me)
			Dim vport As New Viewport(Me) With {.Number = 1, .BlockId = paper.ObjectId}
			ModelSpaceId = blocks.Add(BlockTableRecord.ModelSpace, model)
			PaperSpaceId = blocks.Add("*Paper_Space", paper)
			layouts.Entries("Model") = modelLayout.ObjectId
			layouts.Entries("Layout1") = paperLayout.ObjectId
			model.LayoutId = modelLayout.ObjectId
			paper.LayoutId = paperLayout.ObjectId
			paperLayout.CurrentViewportId = vport.ObjectId
			Dim layers As New LayerTable(Me), textStyles As New TextStyleTable(Me), dimStyles As New DimStyleTable(Me)
			_BlockTableId = blocks.ObjectId
			_LayoutDictionaryId = layouts.ObjectId
			_LayerTableId = layers.ObjectId
			_TextStyleTableId = textStyles.ObjectId
			_DimStyleTableId = dimStyles.ObjectId
			PaperSpaceVportId = vport.ObjectId
			Dimtxsty = textStyles.Add("Standard", New TextStyleTableRecord(Me))
			Dimstyle = dimStyles.Add("Standard", New DimStyleTableRecord(Me))
			Dimtxt = 2.5
			Dimscale = 1
			Cannoscale = New AnnotationScale With {.Scale = 1}
			TileMode = True
		End Sub
	End Class
End Namespace
