''' <summary>
''' Copies a test file set from data/ into a new temporary folder, so a test may change it.
''' </summary>
Module TestData
    Function CopyOf(ByVal Name As String) As String
        Dim Folder As String = NewFolder()
        For Each Extension As String In {".shp", ".shx", ".dbf"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", Name & Extension), Path.Combine(Folder, Name & Extension))
        Next
        Return Path.Combine(Folder, Name & ".shp")
    End Function

    Function BigEndian(ByVal Data() As Byte, ByVal Offset As Integer) As Integer
        Return (CInt(Data(Offset)) << 24) Or (CInt(Data(Offset + 1)) << 16) Or (CInt(Data(Offset + 2)) << 8) Or Data(Offset + 3)
    End Function

    Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module
