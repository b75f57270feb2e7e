Imports BrimeBex

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drawing files for the tests, each in a new temporary folder.</summary>
Friend Module Drawings
	Function Make(Optional extension As String = ".dwg") As String
		Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
		Directory.CreateDirectory(folder)
		Dim file As String = Path.Combine(folder, "drawing" & extension)
		IO.File.WriteAllText(file, "a drawing")
		Return file
	End Function

	''' <summary>The extension pattern that the library reads through DxfIn, from its own getter.</summary>
	Function DxfInExtension() As String
		Dim table As Type = GetType(Commons1).Assembly.GetType("LookupStrings.StringTable")
		Return table.GetMethod("GetString6").Invoke(Nothing, Nothing)
	End Function
End Module
