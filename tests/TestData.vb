''' <summary>
''' Copies a test file set from data/ into a new temporary folder, so a test may change it.
''' </summary>
Module TestData
    Function CopyOf(ByVal Name As String) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        For Each Extension As String In {".shp", ".shx", ".dbf"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", Name & Extension), Path.Combine(Folder, Name & Extension))
        Next
        Return Path.Combine(Folder, Name & ".shp")
    End Function

    Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module
