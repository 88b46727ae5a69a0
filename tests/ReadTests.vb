''' <summary>
''' Reads single records from sample sets and checks their geometry: vertex and part counts,
''' centroids, bounding boxes, area and perimeter. Lines and null shapes have a DBNull area, and
''' points have a DBNull perimeter. Polygon parts carry their own area, centroid, direction and Z
''' range. FindTests checks which record FindbyXY lands on, and DirectionTests checks that
''' SetPartDirection reverses a ring only when the asked direction differs. ReadRecord is shared by
''' all of them.
''' </summary>
Public Class ReadTests
    ''' <summary>
    ''' Opens a copy of the named set and moves to Record, counted from 1. The returned object stays
    ''' open for the caller.
    ''' </summary>
    Friend Shared Function ReadRecord(ByVal Name As String, ByVal Record As Integer) As ShapeFiles
        Dim Shape As New ShapeFiles
        Shape.OpenShape(CopyOf(Name))
        Shape.MoveTo(Record)
        Return Shape
    End Function

    ''' <summary>
    ''' Centroids must match to nine decimal places, and the box is compared in the order xMin,
    ''' yMin, xMax, yMax.
    ''' </summary>
    Private Sub AssertShape(ByVal Shape As ShapeFiles, ByVal Points As Integer, ByVal Parts As Integer, ByVal CentroidX As Double, ByVal CentroidY As Double, ByVal Box() As Double)
        Assert.Equal(Points, Shape.Vertices.Count)
        Assert.Equal(Parts, Shape.Parts.Count)
        Assert.Equal(CentroidX, CDbl(Shape.CentroidX), 9)
        Assert.Equal(CentroidY, CDbl(Shape.CentroidY), 9)
        Assert.Equal(Box, {Shape.Vertices.xMin, Shape.Vertices.yMin, Shape.Vertices.xMax, Shape.Vertices.yMax})
    End Sub

    ''' <summary>
    ''' Record 1 is a closed 10x10 square of 5 points. Record 2 is a square with a 2x2 hole: area
    ''' 100 - 4 = 96 and perimeter 40 + 8 = 48. Record 4 is two squares at x 40..50 and 60..70, with
    ''' area 200 and centroid x (45 + 65) / 2 = 55, because both parts weigh 100.
    ''' </summary>
    <Theory>
    <InlineData(1, 5, 1, 100.0, 5.0, 5.0, 40.0, 0.0, 0.0, 10.0, 10.0)>
    <InlineData(2, 10, 2, 96.0, 25.0, 5.0, 48.0, 20.0, 0.0, 30.0, 10.0)>
    <InlineData(4, 10, 2, 200.0, 55.0, 5.0, 80.0, 40.0, 0.0, 70.0, 10.0)>
    Sub PolygonRecords(ByVal Record As Integer, ByVal Points As Integer, ByVal Parts As Integer, ByVal Area As Double, ByVal CentroidX As Double, ByVal CentroidY As Double, ByVal Perimeter As Double, ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Dim Shape As ShapeFiles = ReadRecord("polygons", Record)
        AssertShape(Shape, Points, Parts, CentroidX, CentroidY, {XMin, YMin, XMax, YMax})
        Assert.Equal(Area, CDbl(Shape.ShapeArea), 9)
        Assert.Equal(Perimeter, CDbl(Shape.Perimeter), 9)
    End Sub

    <Fact>
    Sub EachPolygonPartHasItsOwnAreaCentroidAndDirection()
        ' A hole reports a negative area and the anticlockwise direction, while record 4's rings
        ' are clockwise with a positive area.
        Dim Holed As Part = ReadRecord("polygons", 2).Parts(2)
        Assert.Equal(-4.0, Holed.Area, 9)
        Assert.True(Holed.IsHole)
        Assert.Equal(eDirection.ANTICLOCKWISE, Holed.Direction)
        Dim Squares As Parts = ReadRecord("polygons", 4).Parts
        Assert.Equal(100.0, Squares(1).Area, 9)
        Assert.Equal(100.0, Squares(2).Area, 9)
        Assert.Equal(65.0, Squares(2).CentroidX, 9)
        Assert.Equal(5.0, Squares(2).CentroidY, 9)
        Assert.Equal(eDirection.Clockwise, Squares(2).Direction)
    End Sub

    ''' <summary>
    ''' Record 3 runs diagonally from (0, 20) to (10, 30), so its length is 10 × √2 ≈ 14.1421 and
    ''' its midpoint is (5, 25).
    ''' </summary>
    <Theory>
    <InlineData(1, 2, 1, 5.0, 0.0, 10.0, 0.0, 0.0, 10.0, 0.0)>
    <InlineData(3, 2, 1, 5.0, 25.0, 14.142135623731, 0.0, 20.0, 10.0, 30.0)>
    <InlineData(4, 5, 2, 25.0, 7.5, 30.0, 20.0, 0.0, 30.0, 20.0)>
    Sub LineRecordsHaveTheirMidpointAsCentroid(ByVal Record As Integer, ByVal Points As Integer, ByVal Parts As Integer, ByVal CentroidX As Double, ByVal CentroidY As Double, ByVal Perimeter As Double, ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Dim Shape As ShapeFiles = ReadRecord("lines", Record)
        AssertShape(Shape, Points, Parts, CentroidX, CentroidY, {XMin, YMin, XMax, YMax})
        Assert.Equal(Perimeter, CDbl(Shape.Perimeter), 9)
        ' Lines have no area, so ShapeArea is DBNull rather than 0.
        Assert.True(IsDBNull(Shape.ShapeArea))
    End Sub

    <Fact>
    Sub PointRecord()
        Dim Shape As ShapeFiles = ReadRecord("points", 2)
        ' A point has one vertex, no parts and a box collapsed onto itself.
        AssertShape(Shape, 1, 0, 5.0, 5.0, {5.0, 5.0, 5.0, 5.0})
        Assert.True(IsDBNull(Shape.Perimeter))
    End Sub

    <Fact>
    Sub ZKindsReadTheirZAndMRanges()
        Dim Polygon As ShapeFiles = ReadRecord("polygonsz", 4)
        Assert.Equal(200.0, CDbl(Polygon.ShapeArea), 9)
        ' The Z set mirrors record 4 of polygons: part 1 lies at z 0 and part 2 at z 7, so the
        ' whole record spans 0..7.
        Assert.Equal({0.0, 7.0, 0.0, 0.0, 7.0, 7.0}, {Polygon.Vertices.zMin, Polygon.Vertices.zMax, Polygon.Parts(1).zMin, Polygon.Parts(1).zMax, Polygon.Parts(2).zMin, Polygon.Parts(2).zMax})
        ' Vertices are counted from 1, so vertex 10 is the closing point of part 2.
        Assert.Equal(7.0, Polygon.Vertices(10).Z_Cord)
        Dim Line As ShapeFiles = ReadRecord("linesz", 3)
        Assert.Equal(5.0, CDbl(Line.CentroidX), 9)
        Assert.Equal({2.0, 4.0, 4.0}, {Line.Vertices.zMin, Line.Vertices.zMax, Line.Vertices(2).Z_Cord})
        Dim Point As ShapeFiles = ReadRecord("pointsz", 1)
        ' A lone point's Z and M ranges equal its own Z and Measure.
        Assert.Equal({10.0, 10.0, 100.0}, {Point.Vertices(1).Z_Cord, Point.Vertices.zMax, Point.Vertices(1).Measure})
        Assert.Equal(100.0, Point.Vertices.mMin)
    End Sub

    <Fact>
    Sub NullRecordHasNoVertices()
        ' Record 5 is a null shape: it has an empty vertex list and a DBNull area.
        Dim Shape As ShapeFiles = ReadRecord("polygons", 5)
        Assert.Equal(0, Shape.Vertices.Count)
        Assert.True(IsDBNull(Shape.ShapeArea))
    End Sub
End Class

''' <summary>
''' FindbyXY clears NoMatch and sets CurrentRecord to the record whose shape holds, touches or lies
''' near the given point.
''' </summary>
Public Class FindTests
    ''' <summary>
    ''' (0, 5) lies on record 1's edge and still matches. (22, 5) is inside record 2 but outside its
    ''' hole.
    ''' </summary>
    <Theory>
    <InlineData("polygons", 5.0, 5.0, 1)>
    <InlineData("polygons", 0.0, 5.0, 1)>
    <InlineData("polygons", 65.0, 5.0, 4)>
    <InlineData("polygons", 22.0, 5.0, 2)>
    <InlineData("lines", 5.0, 0.0, 1)>
    <InlineData("lines", 5.0, 50.0, 2)>
    <InlineData("lines", 5.0, 25.0, 3)>
    <InlineData("points", 4.0, 4.0, 2)>
    Sub FindbyXYMovesToTheShapeAtThePoint(ByVal Name As String, ByVal X As Double, ByVal Y As Double, ByVal Record As Integer)
        Dim Shape As New ShapeFiles
        Shape.OpenShape(CopyOf(Name))
        Shape.FindbyXY(X, Y)
        Assert.False(Shape.NoMatch)
        Assert.Equal(Record, Shape.CurrentRecord)
    End Sub

    ''' <summary>
    ''' Record 2's centroid (25, 5) with area 96 puts its hole's centre there too, because (100 × 25
    ''' - 4h) / 96 = 25 only for h = 25. So (25, 5) falls in the hole, and (15, 5) lies between
    ''' records 1 and 2.
    ''' </summary>
    <Theory>
    <InlineData("polygons", 15.0, 5.0)>
    <InlineData("polygons", 25.0, 5.0)>
    <InlineData("lines", 5.0, 10.0)>
    Sub FindbyXYAwayFromEveryShapeIsNoMatch(ByVal Name As String, ByVal X As Double, ByVal Y As Double)
        Dim Shape As New ShapeFiles
        Shape.OpenShape(CopyOf(Name))
        Shape.FindbyXY(X, Y)
        Assert.True(Shape.NoMatch)
    End Sub
End Class

Public Class DirectionTests
    ''' <summary>
    ''' Lists each vertex as "x y," in stored order, so a reversed ring shows up in the text.
    ''' </summary>
    Private Function Coordinates(ByVal Shape As ShapeFiles) As String
        Dim Text As String = ""
        For Each Vertex As Vertice In Shape.Vertices
            Text &= Vertex.X_Cord & " " & Vertex.Y_Cord & ","
        Next
        Return Text
    End Function

    <Fact>
    Sub ClockwisePartIsTurnedAnticlockwise()
        Dim Shape As ShapeFiles = ReadTests.ReadRecord("polygons", 1)
        ' Record 1 is stored clockwise, going up the left edge first.
        Assert.Equal("0 0,0 10,10 10,10 0,0 0,", Coordinates(Shape))
        ' SetPartDirection reverses the ring. Because the first and last points are equal, the
        ' start point stays at (0, 0).
        Shape.SetPartDirection(1, eDirection.ANTICLOCKWISE)
        Assert.Equal("0 0,10 0,10 10,0 10,0 0,", Coordinates(Shape))
        ' After the turn, the part reports area 100 and the anticlockwise direction.
        Assert.Equal(100.0, Shape.Parts(1).Area)
        Assert.Equal(eDirection.ANTICLOCKWISE, Shape.Parts(1).Direction)
    End Sub

    <Fact>
    Sub PartWithTheAskedDirectionIsLeftAlone()
        Dim Shape As ShapeFiles = ReadTests.ReadRecord("polygons", 1)
        ' Asking for the direction a part already has leaves its vertices unchanged.
        Shape.SetPartDirection(1, eDirection.Clockwise)
        Assert.Equal("0 0,0 10,10 10,10 0,0 0,", Coordinates(Shape))
        Assert.Equal(eDirection.Clockwise, Shape.Parts(1).Direction)
    End Sub
End Class
