' Stand-in of the host CAD system's application API, not the host: its documents are kept in a list,
' opening reads the file into a new database, and no window or drawing is shown.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices
	Public NotInheritable Class Application
		Public Shared ReadOnly Property DocumentManager As New DocumentCollection
		''' <summary>The late-bound application object.</summary>
		Public Shared ReadOnly Property AcadApplication As Object = New AcadApplication
	End Class

	''' <summary>Late-bound application object: its Documents are the host's open documents.</summary>
	Public Class AcadApplication
		Public ReadOnly Property Documents As DocumentCollection
			Get
				Return Application.DocumentManager
			End Get
		End Property
	End Class

	Public Class DocumentCollection
		Implements IEnumerable
		Friend ReadOnly Items As New List(Of Document)
		Public ReadOnly Property MdiActiveDocument As Document

		''' <summary>Reads the drawing into a new document, named by its full path, and makes it the active one.</summary>
		Public Function Open(fileName As String, [readOnly] As Boolean) As Document
			Dim data As New Database(False, False)
			data.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, False, "")
			_MdiActiveDocument = New Document(Path.GetFullPath(fileName), data, [readOnly])
			Items.Add(_MdiActiveDocument)
			Return _MdiActiveDocument
		End Function

		''' <summary>Removes a closed document; the active one becomes the last other open one, or Nothing.</summary>
		Friend Sub Remove(doc As Document)
			Items.Remove(doc)
			If _MdiActiveDocument Is doc Then _MdiActiveDocument = Items.LastOrDefault()
		End Sub

		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Items.ToArray().GetEnumerator()
		End Function
	End Class

	''' <summary>An open drawing; it is its own late-bound document object (Save, Close).</summary>
	Public Class Document
		Public ReadOnly Property Name As String
		Public ReadOnly Property Database As Database
		Public ReadOnly Property IsReadOnly As Boolean
		Public ReadOnly Property Editor As New EditorInput.Editor
		''' <summary>True once the document has been saved.</summary>
		Public ReadOnly Property Saved As Boolean

		Friend Sub New(name As String, data As Database, [readOnly] As Boolean)
			_Name = name
			_Database = data
			_IsReadOnly = [readOnly]
		End Sub

		Public ReadOnly Property AcadDocument As Object
			Get
				Return Me
			End Get
		End Property

		Public Sub Save()
			_Saved = True
		End Sub

		Public Sub Close(saveChanges As Boolean)
			If saveChanges Then Save()
			Application.DocumentManager.Remove(Me)
		End Sub
	End Class
End Namespace

Namespace Bricscad.EditorInput
	''' <summary>The document's editor; src/ only hands it on.</summary>
	Public Class Editor
	End Class
End Namespace
