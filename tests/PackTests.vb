''' <summary>
''' Runs Pack on copies of sample sets and checks the rewritten dbf, shp and shx bytes. One test
''' marks a dbf row deleted and expects Pack to drop it and the null-shape record, renumber the
''' rest, rebuild the index and recompute the bounding box. A theory checks that sets with nothing
''' to drop come out byte-identical. The last two tests cover CreateFieldDefsFrom, which gives a new
''' set the field definitions of another set's dbf.
''' </summary>
Public Class PackTests
    ''' <summary>
    ''' Reads the first character after each row's deletion flag, using the header length at offset
    ''' 8, the record length at 10 and the row count at 4. With single-letter names in the first
    ''' field, this spells out the table's rows.
    ''' </summary>
    Private Function Names(ByVal Dbf() As Byte) As String
        Dim HeaderLength As Integer = BitConverter.ToInt16(Dbf, 8)
        Dim RecordLength As Integer = BitConverter.ToInt16(Dbf, 10)
        Dim Text As String = ""
        For Row As Integer = 0 To BitConverter.ToInt32(Dbf, 4) - 1
            Text &= Chr(Dbf(HeaderLength + Row * RecordLength + 1))
        Next
        Return Text
    End Function

    <Fact>
    Sub PackDropsNullAndDeletedRecords()
        Dim ShapeFileName As String = CopyOf("polygons")
        Dim DbfName As String = Path.ChangeExtension(ShapeFileName, "dbf")
        Dim Dbf() As Byte = File.ReadAllBytes(DbfName)
        ' Writes '*' into the third row's flag byte, marking row c deleted; record 5 of this set
        ' is a null shape.
        Dbf(BitConverter.ToInt16(Dbf, 8) + 2 * BitConverter.ToInt16(Dbf, 10)) = Asc("*")
        File.WriteAllBytes(DbfName, Dbf)
        Dim Packed As Boolean = False
        Using Shape As New ShapeFiles
            Shape.OpenShape(ShapeFileName)
            AddHandler Shape.ShapePacked, Sub() Packed = True
            Shape.Pack()
            Assert.True(Packed)
            ' Five records minus the deleted row and the null record leave three, and the cursor
            ' returns to record 1.
            Assert.Equal(3, Shape.RecordCount)
            Assert.Equal(1, Shape.CurrentRecord)
            Shape.MoveTo(3)
            ' The 200-area record, formerly number 4, is now number 3.
            Assert.Equal(200.0, CDbl(Shape.ShapeArea), 9)
        End Using

        Dbf = File.ReadAllBytes(DbfName)
        ' "abd" shows that row c and the null record's row are gone.
        Assert.Equal("abd", Names(Dbf))
        Assert.Equal(26, Dbf(Dbf.Length - 1))
        ' The file is the header, three rows and the trailing 0x1A end marker checked just above.
        Assert.Equal(BitConverter.ToInt16(Dbf, 8) + 3 * BitConverter.ToInt16(Dbf, 10) + 1, Dbf.Length)
        Dim Shp() As Byte = File.ReadAllBytes(ShapeFileName)
        Dim Shx() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, "shx"))
        Assert.Equal(Shp.Length \ 2, BigEndian(Shp, 24))
        ' 124 = 100-byte header + three 8-byte entries, which is 62 words.
        Assert.Equal(124, Shx.Length)
        Assert.Equal(62, BigEndian(Shx, 24))
        For Record As Integer = 1 To 3
            ' Entry r sits at 100 + 8(r - 1) = 92 + 8r. Its offset is in words, hence the
            ' doubling. Each shp record header must carry its new number and the same content
            ' length as its entry.
            Dim Offset As Integer = BigEndian(Shx, 92 + 8 * Record) * 2
            Assert.Equal(Record, BigEndian(Shp, Offset))
            Assert.Equal(BigEndian(Shx, 96 + 8 * Record), BigEndian(Shp, Offset + 4))
        Next
        ' The shp box at bytes 36 to 67 comes from the remaining shapes: x 0..70 and y 0..10,
        ' spanning former records 1, 2 and 4.
        Assert.Equal({0.0, 0.0, 70.0, 10.0}, {BitConverter.ToDouble(Shp, 36), BitConverter.ToDouble(Shp, 44), BitConverter.ToDouble(Shp, 52), BitConverter.ToDouble(Shp, 60)})
        Assert.Equal(70.0, BitConverter.ToDouble(Shx, 52))
    End Sub

    <Theory>
    <InlineData("points")>
    <InlineData("linesz")>
    <InlineData("multipoints")>
    <InlineData("solids")>
    Sub PackWithNothingToDropKeepsTheRecords(ByVal Name As String)
        Dim ShapeFileName As String = CopyOf(Name)
        Dim Before As New List(Of Byte())
        For Each Extension As String In {"shp", "shx", "dbf"}
            Before.Add(File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, Extension)))
        Next
        Using Shape As New ShapeFiles
            Shape.OpenShape(ShapeFileName)
            Dim Count As Integer = Shape.RecordCount
            Shape.Pack()
            Assert.Equal(Count, Shape.RecordCount)
        End Using
        For Each Extension As String In {"shp", "shx", "dbf"}
            ' Before is consumed in extension order, so element 0 always pairs with the file being
            ' read.
            Assert.Equal(Before(0), File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, Extension)))
            Before.RemoveAt(0)
        Next
    End Sub

    <Fact>
    Sub CreateFieldDefsFromCopiesTheOtherTablesFields()
        Dim Source As String = CopyOf("polygons")
        Dim ShapeFileName As String = Path.Combine(NewFolder(), "copy.shp")
        Using Shape As New ShapeFiles
            Shape.OpenShape(ShapeFileName, 1, eShapeType.shpPolygon)
            Shape.CreateFieldDefsFrom(Source)
            Assert.Equal(0, Shape.RecordCount)
            Assert.Equal(4, Shape.ShapeFields.Count)
            ' Fields are numbered from 1 in the source's order and can also be looked up by name.
            Assert.Equal({"NAME", "AREA", "CODE", "WHEN"}, {Shape.ShapeFields(1).FieldName, Shape.ShapeFields(2).FieldName, Shape.ShapeFields(3).FieldName, Shape.ShapeFields(4).FieldName})
            Assert.Equal({ShapeFields.eSFFieldType.SFCChar, ShapeFields.eSFFieldType.SFCNumber, ShapeFields.eSFFieldType.SFCDateTime}, {Shape.ShapeFields("NAME").FieldType, Shape.ShapeFields("CODE").FieldType, Shape.ShapeFields("WHEN").FieldType})
            Assert.Equal({12S, 3S}, {Shape.ShapeFields("AREA").FieldSize, Shape.ShapeFields("AREA").FieldDecimal})
        End Using
        Dim Original() As Byte = File.ReadAllBytes(Path.ChangeExtension(Source, "dbf"))
        Dim Copy() As Byte = File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, "dbf"))
        Dim HeaderLength As Integer = BitConverter.ToInt16(Original, 8)
        ' The copy holds only the header, with no rows and no end marker.
        Assert.Equal(HeaderLength, Copy.Length)
        Assert.Equal(0, BitConverter.ToInt32(Copy, 4))
        ' The first eight bytes (version, update date and row count) are not compared; every byte
        ' after them matches the source header.
        Assert.Equal(Original.Skip(8).Take(HeaderLength - 8), Copy.Skip(8))
        Dim Shp() As Byte = File.ReadAllBytes(ShapeFileName)
        ' As with AppendFieldDefs, the shp gets one leading null record.
        Assert.Equal(112, Shp.Length)
        Assert.Equal({1, 2}, {BigEndian(Shp, 100), BigEndian(Shp, 104)})
        Assert.Equal(0, BitConverter.ToInt32(Shp, 108))
        Assert.Equal(108, File.ReadAllBytes(Path.ChangeExtension(ShapeFileName, "shx")).Length)
    End Sub

    <Fact>
    Sub CreateFieldDefsFromRaisesWhenTheOtherTableIsMissing()
        Using Shape As New ShapeFiles
            Shape.OpenShape(Path.Combine(NewFolder(), "copy.shp"), 1, eShapeType.shpPolygon)
            ' A fresh folder ensures that none.shp does not exist.
            Dim Raised As Exception = Assert.ThrowsAny(Of Exception)(Sub() Shape.CreateFieldDefsFrom(Path.Combine(NewFolder(), "none.shp")))
            Assert.Contains("is missing", Raised.Message)
        End Using
    End Sub
End Class
