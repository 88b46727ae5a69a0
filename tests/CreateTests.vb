''' <summary>
''' Builds new shape file sets and checks their raw bytes against the dBase and shapefile layouts.
''' NewSet opens a fresh path with a shape type, sets StartEmpty, adds five field definitions and
''' calls AppendFieldDefs, which writes the dbf header and the shp and shx files. The tests then
''' read those files back byte by byte. StartEmpty decides whether shp and shx get one leading null
''' record, and AppendFieldDefs on a set that already exists must raise and leave its dbf unchanged.
''' </summary>
Public Class CreateTests
    ''' <summary>
    ''' RecordCount is 0 in both modes, even though with StartEmpty False the shp holds a null
    ''' record.
    ''' </summary>
    Private Function NewSet(ByVal StartEmpty As Boolean) As String
        Dim ShapeFileName As String = Path.Combine(NewFolder(), "new.shp")
        Using Shape As New ShapeFiles
            Shape.OpenShape(ShapeFileName, 1, eShapeType.shpPolygon)
            Shape.StartEmpty = StartEmpty
            Shape.ShapeFields.Add("NAME", ShapeFields.eSFFieldType.SFCChar, 10, 0)
            Shape.ShapeFields.Add("CODE", ShapeFields.eSFFieldType.SFCNumber, 9, 0)
            Shape.ShapeFields.Add("AREA", ShapeFields.eSFFieldType.SFCDoubleFloat, 12, 3)
            Shape.ShapeFields.Add("FLAG", ShapeFields.eSFFieldType.sfBoolean, 1, 0)
            ' The name has twelve characters but a dbf descriptor holds at most eleven, so the
            ' header stores WHEN_CHANGE.
            Shape.ShapeFields.Add("WHEN_CHANGED", ShapeFields.eSFFieldType.SFCDateTime, 8, 0)
            Shape.AppendFieldDefs()
            Assert.Equal(0, Shape.RecordCount)
        End Using
        Return ShapeFileName
    End Function

    <Fact>
    Sub NewShapeFileGetsFieldsAndLeadingNullRecord()
        Dim ShapeFileName As String = NewSet(False)
        Dim Dbf() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, "dbf"))
        Assert.Equal(3, Dbf(0))
        ' Header length 193: a 32-byte file header, five 32-byte descriptors and one terminator
        ' byte.
        Assert.Equal(32 * 6 + 1, BitConverter.ToInt16(Dbf, 8))
        ' Record length 41: one deletion-flag byte plus the five field sizes.
        Assert.Equal(1 + 10 + 9 + 12 + 1 + 8, BitConverter.ToInt16(Dbf, 10))
        Dim Expected = {("NAME", "C", 10, 0), ("CODE", "N", 9, 0), ("AREA", "F", 12, 3), ("FLAG", "L", 1, 0), ("WHEN_CHANGE", "D", 8, 0)}
        For i As Integer = 0 To 4
            Dim p As Integer = 32 + 32 * i
            ' Descriptor i starts at 32 + 32i. Its name is NUL-padded to 11 bytes, with the type
            ' letter at 11, the size at 16 and the decimals at 17.
            Assert.Equal(Left(Expected(i).Item1 & New String(Chr(0), 7), 11), Text.Encoding.ASCII.GetString(Dbf, p, 11))
            Assert.Equal(Expected(i).Item2, Chr(Dbf(p + 11)))
            Assert.Equal(Expected(i).Item3, Dbf(p + 16))
            Assert.Equal(Expected(i).Item4, Dbf(p + 17))
        Next
        ' Byte 192 is the 0x0D that ends the descriptor array.
        Assert.Equal(13, Dbf(32 * 6))

        For Each Extension As String In {"shp", "shx"}
            Dim Data() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, Extension))
            ' 112 = 100-byte header + 8-byte record header + 4-byte null shape type; the shx holds
            ' the header plus one 8-byte index entry.
            Assert.Equal(If(Extension = "shp", 112, 108), Data.Length)
            Assert.Equal(9994, BigEndian(Data, 0))
            ' The length at offset 24 is counted in 16-bit words, so 56 and 54.
            Assert.Equal(Data.Length \ 2, BigEndian(Data, 24))
            Assert.Equal(eShapeType.shpPolygon, CType(BitConverter.ToInt32(Data, 32), eShapeType))
        Next
        Dim Shp() As Byte = File.ReadAllBytes(ShapeFileName)
        Assert.Equal({1, 2}, {BigEndian(Shp, 100), BigEndian(Shp, 104)})
        Assert.Equal(0, BitConverter.ToInt32(Shp, 108))
        Dim Shx() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, "shx"))
        ' Offset 50 words is byte 100, where the null record starts in the shp.
        Assert.Equal(50, BigEndian(Shx, 100))
        Assert.Equal(2, BigEndian(Shx, 104))
    End Sub

    <Fact>
    Sub StartEmptyWritesNoRecord()
        Dim ShapeFileName As String = NewSet(True)
        For Each Extension As String In {"shp", "shx"}
            Dim Data() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, Extension))
            ' With StartEmpty True both files are only the 100-byte header, which is 50 words.
            Assert.Equal(100, Data.Length)
            Assert.Equal(50, BigEndian(Data, 24))
        Next
    End Sub

    <Fact>
    Sub AppendFieldDefsOnExistingSetRaisesAndKeepsTable()
        Dim ShapeFileName As String = CopyOf("polygons")
        Dim DbfName As String = Path.ChangeExtension(ShapeFileName, "dbf")
        Dim Before() As Byte = File.ReadAllBytes(DbfName)
        Using Shape As New ShapeFiles
            Shape.OpenShape(ShapeFileName)
            Shape.ShapeFields.Add("X", ShapeFields.eSFFieldType.SFCChar, 5, 0)
            Dim Raised As Exception = Assert.ThrowsAny(Of Exception)(Sub() Shape.AppendFieldDefs())
            Assert.Contains("new Shape File", Raised.Message)
        End Using
        Assert.Equal(Before, File.ReadAllBytes(DbfName))
    End Sub
End Class
