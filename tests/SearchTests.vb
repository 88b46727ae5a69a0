''' <summary>
''' Runs FindFirst with SQL-like clauses over char, numeric, float, date and logical fields. Each
''' search moves to the first passing record or sets NoMatch. FindNext continues from the current
''' record, under the last clause or after a FindbyXY. The flags set is built by hand:
''' AppendFieldDefs writes the fields, raw rows are appended to the dbf, the row count is patched,
''' and the shx is rewritten so that three entries point at the one null shape.
''' </summary>
Public Class SearchTests
    ''' <summary>
    ''' A set defined by AppendFieldDefs, with three rows written here and three index entries
    ''' that all point at its leading null record.
    ''' </summary>
    Private Function LogicalAndFloatSet() As String
        Dim ShapeFileName As String = Path.Combine(NewFolder(), "flags.shp")
        Using Shape As New ShapeFiles
            Shape.OpenShape(ShapeFileName, 1, eShapeType.shpPoint)
            Shape.ShapeFields.Add("FLAG", ShapeFields.eSFFieldType.sfBoolean, 1, 0)
            Shape.ShapeFields.Add("SIZE", ShapeFields.eSFFieldType.SFCDoubleFloat, 8, 3)
            Shape.ShapeFields.Add("POINTS", ShapeFields.eSFFieldType.SFCNumber, 3, 0)
            Shape.AppendFieldDefs()
        End Using
        Using Dbf As New FileStream(Path.ChangeExtension(ShapeFileName, "dbf"), FileMode.Append)
            ' Each row is 13 bytes: the deletion flag, FLAG (1), SIZE (8) and POINTS (3). Row 1 is
            ' F, 0.25 and 1. Row 2 is all blanks, so every field is null. Row 3 is Y, -30 and 3.
            ' Chr(26) ends the data.
            Dim Rows() As Byte = Text.Encoding.ASCII.GetBytes(" F2.50E-01  1" & Space(13) & " Y-3.0E+01  3" & Chr(26))
            Dbf.Write(Rows, 0, Rows.Length)
        End Using
        Using Dbf As New FileStream(Path.ChangeExtension(ShapeFileName, "dbf"), FileMode.Open)
            Dbf.Seek(4, SeekOrigin.Begin)
            ' The row count at offset 4 is patched to 3, because the rows were written around the
            ' library.
            Dbf.Write(BitConverter.GetBytes(3), 0, 4)
        End Using
        Using Shx As New FileStream(Path.ChangeExtension(ShapeFileName, "shx"), FileMode.Open)
            ' Drops the index entry AppendFieldDefs wrote, then adds three entries of offset 50
            ' words and length 2 words, each naming the null record at byte 100.
            Shx.SetLength(100)
            Shx.Seek(100, SeekOrigin.Begin)
            For Entry As Integer = 1 To 3
                Shx.Write({0, 0, 0, 50, 0, 0, 0, 2}, 0, 8)
            Next
        End Using
        Return ShapeFileName
    End Function

    ''' <summary>
    ''' A Record of 0 means NoMatch is expected. "CODE NOT LIKE %1" uses an unquoted pattern. Y
    ''' counts as TRUE, so row 3 matches FLAG = TRUE. Row 2's blanks are what IS NULL finds.
    ''' </summary>
    <Theory>
    <InlineData("polygons", "NAME = 'b'", 2)>
    <InlineData("polygons", "[NAME] <> 'a'", 2)>
    <InlineData("polygons", "NAME LIKE 'd%'", 4)>
    <InlineData("polygons", "NAME NOT IN ('a', 'b')", 3)>
    <InlineData("polygons", "CODE >= 4", 4)>
    <InlineData("polygons", "CODE NOT IN (1, 2)", 3)>
    <InlineData("polygons", "CODE NOT LIKE %1", 2)>
    <InlineData("polygons", "AREA > 0.5", 1)>
    <InlineData("polygons", "AREA < 0", 2)>
    <InlineData("polygons", "WHEN > 2021/01/01", 3)>
    <InlineData("polygons", "NAME = 'z'", 0)>
    <InlineData("flags", "FLAG = TRUE", 3)>
    <InlineData("flags", "SIZE > 0.2", 1)>
    <InlineData("flags", "SIZE < 1", 1)>
    <InlineData("flags", "SIZE < -1", 3)>
    <InlineData("flags", "SIZE IS NULL", 2)>
    <InlineData("flags", "POINTS NOT IS NULL", 1)>
    <InlineData("flags", "POINTS IN (3)", 3)>
    Sub FindFirstMovesToTheFirstRecordThatPasses(ByVal Name As String, ByVal SQL As String, ByVal Record As Integer)
        Dim Shape As New ShapeFiles
        Shape.OpenShape(If(Name = "flags", LogicalAndFloatSet(), CopyOf(Name)))
        Shape.FindFirst(SQL)
        Assert.Equal(Record = 0, Shape.NoMatch)
        ' CurrentRecord is only checked when a match is expected.
        If Record > 0 Then Assert.Equal(Record, Shape.CurrentRecord)
    End Sub

    <Fact>
    Sub ExponentValuesDoNotDependOnTheCulture()
        Dim Culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' de-DE uses a comma as the decimal separator, yet -3.0E+01 must still read as -30. The
        ' Finally restores the culture so later tests are unaffected.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim Shape As New ShapeFiles
            Shape.OpenShape(LogicalAndFloatSet())
            Shape.FindFirst("SIZE = -30")
            Assert.Equal(3, Shape.CurrentRecord)
        Finally
            Globalization.CultureInfo.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Sub FindNextReachesTheSecondMatchThenNoMatch()
        Dim Shape As New ShapeFiles
        Shape.OpenShape(CopyOf("polygons"))
        ' FindNext reuses this clause from the current record: b is record 2, d is record 4, and
        ' then nothing is left.
        Shape.FindFirst("NAME IN ('b', 'd')")
        Assert.Equal(2, Shape.CurrentRecord)
        Shape.FindNext()
        Assert.False(Shape.NoMatch)
        Assert.Equal(4, Shape.CurrentRecord)
        Shape.FindNext()
        Assert.True(Shape.NoMatch)
    End Sub

    <Fact>
    Sub FindNextAfterFindbyXYFindsTheNextNearestPoint()
        Dim Shape As New ShapeFiles
        Shape.OpenShape(CopyOf("points"))
        ' After FindbyXY, FindNext moves on to the next nearest point, record 2 at (5, 5).
        Shape.FindbyXY(1, 1)
        Assert.Equal(1, Shape.CurrentRecord)
        Shape.FindNext()
        Assert.False(Shape.NoMatch)
        Assert.Equal(2, Shape.CurrentRecord)
    End Sub
End Class
