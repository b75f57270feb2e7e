' Holds a fixed set of strings packed into one byte array and hands each out lazily. The shared
' constructor transforms every byte once before any getter runs. Each GetStringN decodes its own
' offset and length as UTF-8 on first use and caches the result in slot N. The slices are
' contiguous: each starts where the previous ends, and the last ends at byte 71, the array's
' length.
Imports System.Text

Namespace LookupStrings
	Friend Class StringTable
		Friend Shared _encodedBytes As Byte()
		Friend Shared _stringCache As String()

		''' <summary>
		''' Callers pass the slot index along with the slice bounds so the decoded text lands in the
		''' matching cache slot.
		''' </summary>
		Private Shared Function Decode(index As Integer, offset As Integer, count As Integer) As String
			Dim value As String = Encoding.UTF8.GetString(_encodedBytes, offset, count)
			_stringCache(index) = value
			Return value
		End Function

		Public Shared Function GetString0() As String
			' If() returns the cached string when the slot is not Nothing; otherwise it decodes
			' and fills the slot.
			Return If(_stringCache(0), Decode(0, 0, 19))
		End Function

		Public Shared Function GetString1() As String
			Return If(_stringCache(1), Decode(1, 19, 0))
		End Function

		Public Shared Function GetString2() As String
			Return If(_stringCache(2), Decode(2, 19, 9))
		End Function

		Public Shared Function GetString3() As String
			Return If(_stringCache(3), Decode(3, 28, 4))
		End Function

		Public Shared Function GetString4() As String
			Return If(_stringCache(4), Decode(4, 32, 5))
		End Function

		Public Shared Function GetString5() As String
			Return If(_stringCache(5), Decode(5, 37, 4))
		End Function

		Public Shared Function GetString6() As String
			Return If(_stringCache(6), Decode(6, 41, 4))
		End Function

		Public Shared Function GetString7() As String
			Return If(_stringCache(7), Decode(7, 45, 26))
		End Function

		Shared Sub New()
			_stringCache = New String(7) {}
			_encodedBytes = New Byte() {152, 159, 153, 152, 238, 255, 196, 204, 207, 245, 213, 233, 201, 201, 195, 233, 211, 213, 208, 253, 209, 220, 201, 208, 215, 221, 196, 194, 249, 199, 209, 219, 201, 231, 231, 250, 235, 220, 237, 251, 231, 169, 196, 217, 192, 196, 229, 235, 186, 245, 247, 237, 190, 237, 249, 252, 246, 179, 244, 227, 247, 224, 253, 251, 141, 203, 142, 128, 130, 138, 194}
			For i As Integer = 0 To _encodedBytes.Length - 1
				' XOR with the index and 170 is its own inverse, so this loop must run exactly
				' once. The shared constructor guarantees that.
				_encodedBytes(i) = CByte(_encodedBytes(i) Xor i Xor 170)
			Next
		End Sub
	End Class
End Namespace
