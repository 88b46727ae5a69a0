' Finds the shapefile record under a query point, and rewrites the shapefile, its index and its
' dBASE table without null or deleted records, with geometry helpers for ring direction and line
' crossing. FindbyXY starts FindbyCoord at record 1. FindbyCoord calls ReadShapeMBR for each
' record to load its type and bounding box into the mvarRecordShapeType and mvarShape* fields, and
' reads the full geometry into mvarVertices and mvarParts only when the box test passes. Polyline
' hits depend on Extender building a short test segment through the point and TwoLineIntersect
' checking it against each edge. Pack walks the index in record order, copies kept records to
' three temporary files and then moves them over the originals.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class ShapeFiles
    Implements IDisposable
    ''' <summary>
    ''' Vertex list used by the search and orientation code; FindbyCoord clears and reloads it for
    ''' each candidate record, so during a search it holds the record being examined.
    ''' </summary>
    Private WithEvents mvarVertices As Vertices
    ''' <summary>
    ''' Parts of the loaded record; the search code treats each part's Begins and Ends as 1-based
    ''' indexes into mvarVertices, and SetPartDirection indexes this collection by part number.
    ''' </summary>
    Private mvarParts As Parts

    ''' <summary>
    ''' Layer shape type, set from byte 32 of the main file header in Pack; CalcContentLength sizes
    ''' records from it.
    ''' </summary>
    Private mvarShapeType As eShapeType
    ''' <summary>
    ''' Type of the record last read by ReadShapeMBR; FindbyCoord picks its test for each record
    ''' from this value.
    ''' </summary>
    Private mvarRecordShapeType As eShapeType
    ''' <summary>
    ''' Bounding box of the record last read by ReadShapeMBR; for a point record all four fields
    ''' hold the point, and for a null record all four are zero.
    ''' </summary>
    Private mvarShapeXMin As Double
    Private mvarShapeXMax As Double
    Private mvarShapeYMin As Double
    Private mvarShapeYMax As Double
    ''' <summary>
    ''' Set by FindbyCoord: False after a match has been moved to, True when nothing matched.
    ''' </summary>
    Private mvarNoMatch As Boolean
    ''' <summary>
    ''' Set True by FindbyXY after its search returns; mvarFindX and mvarFindY keep the searched
    ''' point.
    ''' </summary>
    Private mvarFindXY As Boolean
    Private mvarFindX As Double
    Private mvarFindY As Double

    ''' <summary>
    ''' Raised as the last step of Pack, after the files have been replaced and the record count
    ''' updated.
    ''' </summary>
    Public Event ShapePacked As ShapePackedEventHandler
    ''' <summary>
    ''' Arguments are untyped and compared late-bound under Option Strict Off. A DBNull argument is
    ''' ignored, so Min(DBNull.Value, 3) gives 3, and equal values return vValue2.
    ''' </summary>
    Private Function Min(ByVal vValue1, ByVal vValue2)
        If (vValue1.Equals(DBNull.Value)) Then
            Min = vValue2
        ElseIf (vValue2.Equals(DBNull.Value)) Then
            Min = vValue1
        ElseIf vValue1 < vValue2 Then
            Min = vValue1
        Else
            Min = vValue2
        End If
    End Function
    ''' <summary>
    ''' Mirror of Min: a DBNull argument yields the other value, and ties return vValue2.
    ''' </summary>
    Private Function Max(ByVal vValue1, ByVal vValue2)
        If (vValue1.Equals(DBNull.Value)) Then
            Max = vValue2
        ElseIf (vValue2.Equals(DBNull.Value)) Then
            Max = vValue1
        ElseIf vValue1 > vValue2 Then
            Max = vValue1
        Else
            Max = vValue2
        End If
    End Function
    ''' <summary>
    ''' Right-aligns the value by prefixing spaces, and a longer value is returned whole rather than
    ''' cut: LPad("42", 5) gives "   42", and LPad("123456", 5) gives "123456". DBNull yields length
    ''' spaces.
    ''' </summary>
    Private Function LPad(ByVal vData As Object, ByVal length As Short) As String
        If IsDBNull(vData) Then
            LPad = Space(length)
            Exit Function
        End If
        Dim strOutput As String = CType(vData, String)
        length = length - Len(strOutput)
        If length > 0 Then
            strOutput = New String(" "c, length) & strOutput
        End If
        LPad = strOutput
    End Function
    ''' <summary>
    ''' Always returns exactly length characters, because the value is padded and then cut by Left:
    ''' RPad("abcdef", 3) gives "abc" and RPad("ab", 4) gives "ab  ". DBNull gives all spaces.
    ''' </summary>
    Private Function RPad(ByVal vData As Object, ByVal length As Short) As String
        RPad = Space(length)
        If Not IsDBNull(vData) Then
            RPad = Left(vData & New String(" "c, length), length)
        End If
    End Function

    ''' <summary>
    ''' The result is in 16-bit words, the unit used by record headers and the index, and covers
    ''' only the content after the 8-byte record header. For example, a polyline with 1 part and 5
    ''' points gives 24 + 40 + 0 = 64 words, which is 44 fixed bytes, 4 bytes of part index and 80
    ''' bytes of points. Types not listed give 0.
    ''' </summary>
    Private Function CalcContentLength() As Integer
        'Function calculates length of shape record if written to shape file
        Dim ContentLength As Integer
        Select Case mvarShapeType
            Case eShapeType.shpNull
                ' A null record holds only its 4-byte type, which is 2 words.
                ContentLength = 2
            Case eShapeType.shpPoint
                ' Type plus X and Y: 4 + 16 bytes, or 10 words.
                ContentLength = 10
            Case eShapeType.shpMultiPoint
                ' Type, box and point count take 40 bytes (20 words), and each XY point adds 16
                ' bytes (8 words).
                ContentLength = 20 + mvarVertices.Count * 8
            Case eShapeType.shpPolyLine, eShapeType.shpPolygon
                ' The 24 covers 22 fixed words plus one 2-word part index; each further part adds
                ' 2 words.
                ContentLength = 24 + mvarVertices.Count * 8 + (mvarVertices.NoOfParts - 1) * 2
            Case eShapeType.shpPointM
                ' The M variant adds an 8-byte measure, giving 14 words; PointZ adds both Z and M,
                ' giving 18 words.
                ContentLength = 14
            Case eShapeType.shpMultiPointM
                ' M variants add an M range of 8 words and 4 words per vertex, which makes 12
                ' words per vertex.
                ContentLength = 28 + mvarVertices.Count * 12
            Case eShapeType.shpPolyLineM, eShapeType.shpPolygonM
                ContentLength = 32 + mvarVertices.Count * 12 + (mvarVertices.NoOfParts - 1) * 2
            Case eShapeType.shpPointZ
                ContentLength = 18
            Case eShapeType.shpMultiPointZ
                ' Z variants add both Z and M ranges (16 words), and each vertex carries X, Y, Z
                ' and M (16 words).
                ContentLength = 36 + mvarVertices.Count * 16
            Case eShapeType.shpPolyLineZ, eShapeType.shpPolygonZ
                ContentLength = 40 + mvarVertices.Count * 16 + (mvarVertices.NoOfParts - 1) * 2
            Case eShapeType.shpMultiPatch
                ' Multipatch stores a part type beside each part index, so each part costs 4
                ' words; 38 is the 76-byte fixed part with both ranges.
                ContentLength = 38 + mvarVertices.Count * 16 + mvarVertices.NoOfParts * 4
        End Select
        CalcContentLength = ContentLength
    End Function

    ''' <summary>
    ''' Returns 0 for a zero angle instead of an unbounded cotangent. The argument is ByRef but is
    ''' not changed.
    ''' </summary>
    Private Function CoTan(ByRef Angle As Double) As Double
        If Angle <> 0 Then
            CoTan = 1 / Math.Tan(Angle)
        Else
            CoTan = 0
        End If
    End Function
    ''' <summary>
    ''' Turns the edge from (VertE1, VertN1) to (VertE2, VertN2) into an angle in degrees and meets
    ''' the line through it with a line through the site at the fixed Orientation of 90. Without
    ''' Tolerance, it reports a crossing only when that point lies east of the site and within the
    ''' edge's N span, ends included.
    ''' </summary>
    Private Function FindCrossover(ByVal SiteE As Double, ByVal SiteN As Double, ByVal VertE1 As Double, ByVal VertN1 As Double, ByVal VertE2 As Double, ByVal VertN2 As Double, Optional ByVal Tolerance As Object = Nothing) As Boolean
        'Initialization
        Dim Pi As Double = 3.14159265358979
        Dim Orientation As Short
        Dim Gradient As Double
        Dim Radians As Double
        Dim Azimuth As Double
        Dim BackAzimuth As Double
        Dim Degrees As Double
        Dim Back1 As Double
        Dim Back2 As Double
        Dim IntE As Double
        Dim IntN As Double
        Dim Crosses As Boolean
        Orientation = 90
        Dim DeltaE As Double = VertE2 - VertE1
        Dim DeltaN As Double = VertN2 - VertN1
        ' Gradient is E over N, the reverse of the usual slope, so an edge with DeltaN = 0 gets 0
        ' here and is told apart by the sign tests below.
        If DeltaN <> 0 Then
            Gradient = DeltaE / DeltaN
        Else
            Gradient = 0
        End If

        Azimuth = 0
        Radians = Math.Atan(Gradient)

        ' Spreads the -90..90 result of Atan over a full circle using the signs of DeltaE and
        ' DeltaN. For example, DeltaE = 1 and DeltaN = 1 give Radians = pi/4 and Azimuth = 5pi/4,
        ' which is 225 degrees after the conversion below.
        If DeltaE > 0.0# Then
            If DeltaN > 0.0# Then
                Azimuth = Pi + Radians
            ElseIf DeltaN < 0.0# Then
                Azimuth = 2 * Pi + Radians
            Else 'DeltaN = 0.0
                Azimuth = Pi
            End If
        ElseIf DeltaE < 0.0# Then
            If DeltaN >= 0.0# Then
                Azimuth = Pi + Radians
            Else 'DeltaN < 0.0
                Azimuth = Radians
            End If
        Else 'DeltaE = 0.0
            ' A vertical or zero-length edge leaves Azimuth at 0, and the degree conversion below
            ' then skips it.
            Azimuth = 0
        End If
        'Relative to Front Lot & not to North
        If Azimuth <> 0 Then Azimuth = Azimuth / (Pi / 180)

        ' Back1 and Back2 are angle gaps folded into 0..180. In the 225-degree example,
        ' BackAzimuth = 45, Back1 = 135, Degrees = 225 and Back2 = 180.
        BackAzimuth = Azimuth + 180
        If BackAzimuth >= 360 Then BackAzimuth = BackAzimuth - 360
        Back1 = Math.Abs(Orientation - Azimuth)
        If Back1 > 180 Then Back1 = 360 - Back1

        ' Degrees maps 0 to 360 and 180 to 0, so an edge running due east (Azimuth 180) gets
        ' Degrees 0 and later takes the IntE = VertE1 branch.
        Degrees = Azimuth
        If Degrees = 0 Then Degrees = 360
        If Degrees = 180 Then Degrees = 0

        Back2 = Math.Abs(Degrees - BackAzimuth)
        If Back2 > 180 Then Back2 = 360 - Back2

        ' When the two gaps sum to exactly 180 and Degrees is not 0, the function returns False
        ' without computing any intersection.
        If (180 - (Back1 + Back2)) = 0 And Degrees <> 0 Then
            FindCrossover = False
            'Neither Line is Perependicular or Vertical
        Else
            Dim Radians2 As Double = Orientation * (Pi / 180)
            Dim Radians3 As Double = Degrees * (Pi / 180)

            If Orientation = 0 Or Orientation = 180 Or Radians2 = Radians3 Then
                'Line 1 is horizontal or parallel - no intersection
                IntE = SiteE
            ElseIf Degrees = 0 Or Degrees = 180 Then
                IntE = VertE1
            Else  'Calculate X Location
                ' General case: each line is written through its own point using the cotangent of
                ' its angle, and the two are solved for their common E.
                IntE = VertN1 - SiteN - VertE1 * CoTan(Radians3) + SiteE * CoTan(Radians2)
                IntE = IntE / (CoTan(Radians2) - CoTan(Radians3))
            End If

            If Orientation = 90 Or Orientation = 270 Then
                'Line is perpendicular & only intersection is the site itself
                IntN = SiteN
            Else
                ' N on the edge's line at IntE, taken from the edge's cotangent.
                IntN = VertN1 + (IntE - VertE1) * CoTan(Radians3)
            End If

            Crosses = False
            ' Tolerance is compared late-bound. With it, the test is only the straight-line
            ' distance from the site to the intersection, whichever side that point lies on.
            If Not IsNothing(Tolerance) Then
                If Math.Sqrt((SiteN - IntN) ^ 2 + (SiteE - IntE) ^ 2) <= Tolerance Then Crosses = True
            Else
                ' Without Tolerance, the N span is tested in whichever direction the edge runs.
                If IntE > SiteE Then
                    If VertN1 < VertN2 Then
                        If IntN >= VertN1 AndAlso IntN <= VertN2 Then Crosses = True
                    Else
                        If IntN <= VertN1 AndAlso IntN >= VertN2 Then Crosses = True
                    End If
                End If
            End If
        End If
        FindCrossover = Crosses
    End Function
    ''' <summary>
    ''' Finds the first vertex carrying PartNo and walks forward only while PartNo matches, so one
    ''' contiguous run is taken as the part. It sums shoelace terms over consecutive pairs, and if
    ''' the sign disagrees with Orientation it writes the part back in reverse order. Nothing
    ''' happens when no vertex has that PartNo.
    ''' </summary>
    Public Sub SetPartDirection(ByRef PartNo As Short, ByRef Orientation As eDirection)
        'Direction is the facing of the part
        'AREA SETS DIRECTION 
        'Direction is setup based on the area total
        Dim Count As Integer
        Dim Size As Double
        Dim Area As Double

        Dim Vertex As Vertice
        Dim PartType As eDirection

        Dim BeginFound As Boolean
        With mvarVertices
            For Count = 1 To .Count
                If mvarVertices(Count).PartNo = PartNo Then
                    BeginFound = True
                    Exit For
                End If
            Next Count

            If BeginFound Then
                ' Temp keeps a copy of the part, so the reversal below can overwrite mvarVertices
                ' while still reading the original order.
                Dim Temp As New Vertices
                With mvarVertices(Count)
                    Vertex = Temp.AddVertice(.X_Cord, .Y_Cord, .PartNo, .Measure, .Z_Cord, .PartType, Nothing)
                End With
                Count = Count + 1
                Do While Count <= .Count
                    With mvarVertices(Count)
                        If .PartNo <> PartNo Then Exit Do
                        Vertex = Temp.AddVertice(.X_Cord, .Y_Cord, .PartNo, .Measure, .Z_Cord, .PartType, Nothing)
                        ' Shoelace term x(i-1)*y(i) - x(i)*y(i-1). For the closed square
                        ' (0,0),(1,0),(1,1),(0,1),(0,0) the terms are 0, 1, 1 and 0, so Size = 2,
                        ' which is twice the area.
                        Area = mvarVertices(Count - 1).X_Cord * .Y_Cord - .X_Cord * mvarVertices(Count - 1).Y_Cord
                        Size = Size + Area
                        Count = Count + 1
                    End With
                Loop
                ' Count now points at the part's last vertex, where the reversing write starts.
                Count = Count - 1

                ' A positive sum means anticlockwise with Y pointing up; a zero sum, as for a
                ' degenerate part, is classed as Clockwise.
                If Size > 0 Then
                    PartType = eDirection.ANTICLOCKWISE
                Else
                    PartType = eDirection.Clockwise
                End If
                If PartType <> Orientation Then
                    ' Reading Temp forward while Count steps back from the last slot reverses the
                    ' part within the same slots: A,B,C in slots 4..6 become C,B,A.
                    For Each Vertex In Temp
                        With mvarVertices(Count)
                            .X_Cord = Vertex.X_Cord
                            .Y_Cord = Vertex.Y_Cord
                            .Z_Cord = Vertex.Z_Cord
                            .Measure = Vertex.Measure
                            .PartType = Vertex.PartType
                            .PartNo = Vertex.PartNo
                            Count = Count - 1
                        End With
                    Next Vertex
                End If

                ' Area is half the sum, signed by the requested direction because after any
                ' reversal the part runs that way. The part is skipped when mvarParts is empty.
                If mvarParts.Count > 0 Then
                    With mvarParts(PartNo)
                        If Orientation = eDirection.ANTICLOCKWISE Then
                            .Area = Math.Abs(Size * 0.5)
                        Else
                            .Area = -Math.Abs(Size * 0.5)
                        End If
                        .Direction = Orientation
                    End With
                End If
                Temp = Nothing
            End If
        End With
    End Sub
    ''' <summary>
    ''' The point is stored after the search, so the stored values play no part in this search.
    ''' </summary>
    Public Sub FindbyXY(ByVal InX As Double, ByVal InY As Double)
        FindbyCoord(InX, InY, 1)
        mvarFindX = InX
        mvarFindY = InY
        mvarFindXY = True
    End Sub
    'Gets the next Shape that crosses a screen point (SreenX,ScreenY)
    Private Sub FindbyCoord(ByVal InX As Double, ByVal InY As Double, ByVal StartRecord As Long)
        ' Scans from StartRecord to mvarShapeCount. Points keep the nearest point anywhere, and
        ' multipoints whose box holds the query point offer their nearest vertex. The first
        ' polygon containing the point, or the first polyline within the test segment, ends the
        ' scan. On a hit the code moves to that record and clears mvarNoMatch; otherwise it sets
        ' mvarNoMatch.
        Dim Record As Integer
        Dim j As Integer
        Dim Vertex As Integer
        Dim EdgeEnd As Double
        Dim PointX As Double
        Dim PointY As Double
        Dim CrossingX As Double
        ' Starting at Double.MaxValue lets any finite distance become the first candidate.
        Dim ShortestDistance As Double = Double.MaxValue
        ' 0 means no match yet, since record numbers start at 1.
        Dim FoundShape As Integer

        Dim Ys As Double
        Dim Xs As Double
        Dim Line1X1 As Double
        Dim Line1Y1 As Double
        Dim Line1X2 As Double
        Dim Line1Y2 As Double

        ' Record numbers are 1-based.
        For Record = StartRecord To mvarShapeCount
            ReadShapeMBR(Record)
            Select Case mvarRecordShapeType
                Case eShapeType.shpPoint, eShapeType.shpPointM, eShapeType.shpPointZ
                    ' Uses <=, so among equally near points the later record wins; point records
                    ' are not box-filtered, so the nearest point in the whole range is chosen.
                    If Math.Sqrt((InX - mvarShapeXMin) ^ 2 + (InY - mvarShapeYMin) ^ 2) <= ShortestDistance Then
                        FoundShape = Record
                        ShortestDistance = Math.Sqrt((InX - mvarShapeXMin) ^ 2 + (InY - mvarShapeYMin) ^ 2)
                    End If
                Case eShapeType.shpMultiPoint, eShapeType.shpMultiPointM, eShapeType.shpMultiPointZ
                    ' Only multipoints whose box holds the query point are read. Their vertices
                    ' compete with point records on the same ShortestDistance, using strict <.
                    If InX >= mvarShapeXMin AndAlso InX <= mvarShapeXMax AndAlso InY >= mvarShapeYMin AndAlso InY <= mvarShapeYMax Then
                        mvarVertices.Clear()
                        mvarParts.Clear()
                        ReadShapeRecord(Record)
                        With mvarVertices
                            For j = 1 To .Count
                                With .Item(j)
                                    If Math.Sqrt((InX - .X_Cord) ^ 2 + (InY - .Y_Cord) ^ 2) < ShortestDistance Then
                                        ShortestDistance = Math.Sqrt((InX - .X_Cord) ^ 2 + (InY - .Y_Cord) ^ 2)
                                        FoundShape = Record
                                    End If
                                End With
                            Next j
                        End With
                    End If
                Case eShapeType.shpPolygon, eShapeType.shpPolygonM, eShapeType.shpPolygonZ, eShapeType.shpMultiPatch
                    If InX >= mvarShapeXMin AndAlso InX <= mvarShapeXMax AndAlso InY >= mvarShapeYMin AndAlso InY <= mvarShapeYMax Then

                        ' Both collections are cleared first, so they hold only this record's
                        ' geometry.
                        mvarVertices.Clear()
                        mvarParts.Clear()
                        ReadShapeRecord(Record)
                        'Determining if point is in a polygon 
                        Dim InsidePoly As Integer = 0
                        With mvarParts
                            'STEP 1 - Determine Count of Vertices crossed by Ray from Point
                            For j = 1 To .Count
                                With .Item(j)
                                    With mvarVertices.Item(.Begins)
                                        PointX = .X_Cord
                                        PointY = .Y_Cord
                                    End With
                                    For Vertex = .Begins + 1 To .Ends

                                        ' Wraps the last edge back to the first vertex: with
                                        ' Begins = 1 and Ends = 5, Vertex 2..4 map to 2..4 and
                                        ' Vertex 5 maps to (4 Mod 4) + 1 = 1. A part with one
                                        ' vertex never enters this loop, so the Mod never gets a
                                        ' zero divisor.
                                        EdgeEnd = ((Vertex - .Begins) Mod (.Ends - .Begins)) + .Begins
                                        With mvarVertices.Item(EdgeEnd)
                                            Xs = .X_Cord
                                            Ys = .Y_Cord
                                            'Check if corner vertex lying on ray
                                            If IsPointOnLine(InX, InY, PointX, PointY, Xs, Ys) Then
                                                ' A point lying on any edge selects this record at
                                                ' once, skipping the crossing count and the rest of
                                                ' the scan.
                                                MoveTo(Record)
                                                mvarNoMatch = False
                                                Exit Sub
                                            End If
                                        End With

                                        'Point Crosses when 
                                        'The Polygon Intersects the Ray vertically and 
                                        'the ray lies between the lesser x coordinate and the 
                                        'Greatest
                                        '(1) and (2) and (3) and (4)
                                        '(1)Horizontally, the ray is between or further to the left of the points
                                        '(2)Vertically, the point is between the two, but not on the top line
                                        '(3)the horizonal ray lies between the minimum X and the greater
                                        '(4) When the ray is horizontal, there is a Y intersection

                                        If InY > Min(PointY, Ys) Then
                                            ' The half-open Y test (strictly above the lower end,
                                            ' at or below the upper) counts a ray through a shared
                                            ' vertex once. The PointY <> Ys check skips horizontal
                                            ' edges.
                                            If InY <= Max(PointY, Ys) Then
                                                If InX <= Max(PointX, Xs) Then
                                                    If PointY <> Ys Then
                                                        ' E where the edge meets the line Y = InY. Edge
                                                        ' (0,0)-(2,2) with InY = 1 gives CrossingX = 1*2/2 +
                                                        ' 0 = 1, so a point at InX = 0.5 counts one crossing
                                                        ' to its right.
                                                        CrossingX = (InY - PointY) * (Xs - PointX) / (Ys - PointY) + PointX
                                                        ' A vertical edge counts directly, because the Max
                                                        ' test above already put the point on or left of it.
                                                        If PointX = Xs Or InX <= CrossingX Then
                                                            InsidePoly = InsidePoly + 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' The current vertex becomes the start of the next edge.
                                        PointY = Ys
                                        PointX = Xs
                                    Next Vertex
                                    'One Last Check for Inside Hole
                                    If InsidePoly Mod 2 <> 0 Then
                                        ' The count runs on over all the parts, so a point in a
                                        ' hole is counted by both rings. An odd count after the
                                        ' last part means the point is inside the polygon.
                                        If j = mvarParts.Count Then
                                            FoundShape = Record
                                            Exit For
                                        End If
                                    End If
                                End With
                            Next j
                        End With
                        ' A containing polygon stops the record scan and replaces any point or
                        ' multipoint candidate found earlier.
                        If FoundShape > 0 Then Exit For
                    End If
                Case eShapeType.shpPolyLine, eShapeType.shpPolyLineM, eShapeType.shpPolyLineZ
                    If InX >= mvarShapeXMin AndAlso InX <= mvarShapeXMax AndAlso InY >= mvarShapeYMin AndAlso InY <= mvarShapeYMax Then
                        mvarVertices.Clear()
                        mvarParts.Clear()
                        ReadShapeRecord(Record)

                        'START SEARCH
                        EdgeEnd = 0
                        With mvarParts
                            For j = 1 To .Count
                                With .Item(j)
                                    With mvarVertices.Item(.Begins)
                                        Xs = .X_Cord
                                        Ys = .Y_Cord
                                    End With

                                    'Start with the two points of the line
                                    'Calculation begins with the extension of the line.
                                    'First of all we must calculate the length of the line
                                    'with the help of the coordinates.
                                    For Vertex = .Begins + 1 To .Ends
                                        With mvarVertices.Item(Vertex)
                                            PointX = .X_Cord
                                            PointY = .Y_Cord

                                            ' An edge is tested only when the query point is not
                                            ' its end vertex and the edge has nonzero length; Xs
                                            ' and Ys advance below either way.
                                            If InX <> PointX Or InY <> PointY Then
                                                ' Extender gives a 20-unit segment through the query
                                                ' point, square to the edge. A strict crossing with
                                                ' the edge means the point lies within 10 units of
                                                ' it along that segment.
                                                If Xs <> PointX Or Ys <> PointY Then
                                                    'For the determination of the cutting point we must
                                                    'determine the Quaddrant. First of all we have to
                                                    'determine the Coordinates of the ThisPoint
                                                    'Is the point before the line start?
                                                    'We need an point that is before the start-point
                                                    'Functio for start and end point creating
                                                    Extender(InX, InY, Xs, Ys, PointX, PointY, _
                                                    Line1X1, Line1Y1, Line1X2, Line1Y2)
                                                    'Is the point cutting the line?
                                                    If TwoLineIntersect(Line1X1, Line1Y1, _
                                                        Line1X2, Line1Y2, _
                                                        Xs, Ys, PointX, PointY) Then
                                                        'We have found the line
                                                        FoundShape = Record
                                                        ' Ends the vertex loop; the FoundShape checks then
                                                        ' end the part and record loops, so the first
                                                        ' polyline hit wins.
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                            Xs = PointX
                                            Ys = PointY
                                        End With
                                    Next Vertex
                                End With
                                If FoundShape > 0 Then Exit For
                            Next j
                        End With
                        If FoundShape > 0 Then Exit For
                    End If
            End Select
        Next Record
        ' The record moved to is the last candidate: the nearest point or multipoint vertex, or
        ' the polygon or polyline that ended the scan.
        If FoundShape > 0 Then
            MoveTo(FoundShape)
            mvarNoMatch = False
        Else
            mvarNoMatch = True
        End If
    End Sub
    ''' <summary>
    ''' Reads only one record's type and box, and calls OpenStream and CloseStream for both files on
    ''' every call, which is once per record FindbyCoord scans.
    ''' </summary>
    Private Sub ReadShapeMBR(ByVal RecordNumber As Integer)
        Dim iOffset As Integer
        Dim CurrentOffset As Integer
        Dim bytDataBuffer(3) As Byte

        OpenStream(mvarShapeFile, ShapeFile, False)
        OpenStream(mvarShapeIndex, IndexFile, False)

        If RecordNumber > 1 Then
            ' Index entries follow the 100-byte header at 8 bytes each, starting with a big-endian
            ' offset in 16-bit words. Doubling the offset gives bytes, and +4 skips the record
            ' number, so CurrentOffset lands on the content-length field: an offset of 50 gives
            ' 104.
            iOffset = 100 + (RecordNumber - 1) * 8
            IndexFile.Seek(iOffset, System.IO.SeekOrigin.Begin)
            IndexFile.Read(bytDataBuffer, 0, 4)
            Array.Reverse(bytDataBuffer)
            CurrentOffset = (BitConverter.ToInt32(bytDataBuffer, 0) * 2) + 4
        Else
            ' The first record always follows the 100-byte header, so no index read is needed.
            CurrentOffset = 104 '100 + 4)
        End If

        ' Skips the content length to the shape type, which is little-endian and needs no
        ' reversal.
        ShapeFile.Seek(CurrentOffset + 4, System.IO.SeekOrigin.Begin)
        ShapeFile.Read(bytDataBuffer, 0, 4)
        mvarRecordShapeType = BitConverter.ToInt32(bytDataBuffer, 0)

        Dim bytVertices(31) As Byte
        Select Case mvarRecordShapeType
            Case eShapeType.shpNull
                mvarShapeXMin = 0
                mvarShapeYMin = 0
                mvarShapeXMax = 0
                mvarShapeYMax = 0
            Case eShapeType.shpPoint, eShapeType.shpPointZ, eShapeType.shpPointM
                ' A point record has X and Y right after its type and no box, so the box shrinks
                ' to the point.
                ShapeFile.Read(bytVertices, 0, 16)
                mvarShapeXMin = BitConverter.ToDouble(bytVertices, 0)
                mvarShapeYMin = BitConverter.ToDouble(bytVertices, 8)
                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin
            Case Else
                ' Every other non-null type begins with Xmin, Ymin, Xmax and Ymax.
                ShapeFile.Read(bytVertices, 0, 32)
                mvarShapeXMin = BitConverter.ToDouble(bytVertices, 0)
                mvarShapeYMin = BitConverter.ToDouble(bytVertices, 8)
                mvarShapeXMax = BitConverter.ToDouble(bytVertices, 16)
                mvarShapeYMax = BitConverter.ToDouble(bytVertices, 24)
        End Select

        CloseStream(ShapeFile, False)
        CloseStream(IndexFile, False)

    End Sub
    'MAKE A LINE
    'Channel the line with help of both angles
    'Normaly will 10 Units included
    Private Sub Extender(ByVal XPrime As Double, ByVal YPrime As Double, _
                         ByVal xMin As Double, ByVal yMin As Double, _
                         ByVal xMax As Double, ByRef yMax As Double, _
                         ByRef XFrom As Double, ByRef YFrom As Double, _
                         ByRef XTo As Double, ByRef YTo As Double)
        ' XTo/YTo end up 10 units to one side of (XPrime, YPrime) and XFrom/YFrom 10 units to the
        ' other, on a line square to the edge from (xMin, yMin) to (xMax, yMax). These inputs are
        ' simply the edge's start and end, not a sorted range, and yMax is not changed.
        Dim Pi As Double = 3.14159265358979
        Dim Gradient As Double
        'Calculation of the Length of the Vor- and Nachlinie

        'Länge der Vornlinie
        Dim DeltaY2 As Double
        Dim DeltaX2 As Double
        Dim Radians2 As Double
        Dim C1 As Double

        DeltaY2 = yMax - yMin
        DeltaX2 = xMax - xMin

        If DeltaY2 <> 0.0# Then
            Gradient = DeltaX2 / DeltaY2
        Else
            Gradient = 0.0#
        End If
        C1 = 0
        Radians2 = Math.Atan(Gradient)

        ' Same quadrant spreading as FindCrossover. An edge with DeltaX2 = 1 and DeltaY2 = 1 gets
        ' 225 degrees, then 315 after the +90, which puts XTo,YTo about 7.07 units up-left of the
        ' point and XFrom,YFrom the same distance down-right.
        If DeltaX2 > 0.0# Then
            If DeltaY2 > 0.0# Then
                C1 = Pi + Radians2
            ElseIf DeltaY2 < 0.0# Then
                C1 = 2 * Pi + Radians2
            Else 'DeltaY2 = 0.0
                C1 = Pi
            End If
        ElseIf DeltaX2 < 0.0# Then
            If DeltaY2 >= 0.0# Then
                C1 = Pi + Radians2
            Else 'DeltaY2 < 0.0
                C1 = Radians2
            End If
        Else 'DeltaX2 = 0.0
            ' A vertical edge keeps 0, skips conversion and becomes 90 after the +90, giving a
            ' horizontal segment from X-10 to X+10.
            C1 = 0.0
        End If
        'A horizontal edge, either way along X, gets an upright test segment
        If DeltaY2 = 0.0# And DeltaX2 <> 0.0# Then C1 = Pi / 2

        'Relative zum Vorder- also nicht zum Nordlot
        If C1 <> 0 Then C1 = C1 / (Pi / 180)

        'Length of 1
        C1 = C1 + 90

        If C1 > 360 Then C1 = C1 - 360
        ' Exact right angles are set directly, so the ends carry no Cos or Sin rounding.
        If (C1 = 90 Or C1 = 270) Then
            YTo = YPrime
            XTo = XPrime - 10
        ElseIf (C1 = 0 Or C1 = 180) Then
            XTo = XPrime
            YTo = YPrime - 10
        Else
            XTo = XPrime - (Math.Cos(C1 * (Pi / 180)) * 10)
            YTo = YPrime - (Math.Sin(C1 * (Pi / 180)) * 10)
        End If

        'Länge der Nachlinie
        C1 = C1 - 180

        ' The second end uses the opposite direction; since Cos and Sin change sign over 180
        ' degrees, XFrom,YFrom mirror XTo,YTo about the point.
        If C1 < 0 Then C1 = 360 + C1
        If (C1 = 90 Or C1 = 270) Then
            YFrom = YPrime
            XFrom = XPrime + 10
        ElseIf (C1 = 0 Or C1 = 180) Then
            XFrom = XPrime
            YFrom = YPrime + 10
        Else
            XFrom = XPrime - (Math.Cos(C1 * (Pi / 180)) * 10)
            YFrom = YPrime - (Math.Sin(C1 * (Pi / 180)) * 10)
        End If
    End Sub
    ''' <summary>
    ''' dAlongLine1 and dAlongLine2 are the fractions along each segment where their lines meet, and
    ''' only values strictly between 0 and 1 count, so touching at an endpoint is not a hit. A zero
    ''' denominator (parallel or collinear) leaves both at 0 and returns False. For example,
    ''' (0,0)-(2,0) against (1,-1)-(1,1) gives denominator 4 and both fractions 2/4 = 0.5, so True.
    ''' </summary>
    Private Function TwoLineIntersect(ByRef Line1X1 As Double, ByRef Line1Y1 As Double, _
                                     ByRef Line1X2 As Double, ByRef Line1Y2 As Double, _
                                     ByRef Line2X1 As Double, ByRef Line2Y1 As Double, _
                                     ByRef Line2X2 As Double, ByRef Line2Y2 As Double) As Boolean

        Dim dDenominator As Double
        dDenominator = ((Line2Y2 - Line2Y1) * (Line1X2 - Line1X1)) - ((Line2X2 - Line2X1) * (Line1Y2 - Line1Y1))

        Dim dAlongLine1 As Double
        Dim dAlongLine2 As Double
        If dDenominator <> 0 Then
            dAlongLine1 = ((Line2X2 - Line2X1) * (Line1Y1 - Line2Y1)) - ((Line2Y2 - Line2Y1) * (Line1X1 - Line2X1))
            dAlongLine1 = dAlongLine1 / dDenominator
            dAlongLine2 = ((Line1X2 - Line1X1) * (Line1Y1 - Line2Y1)) - ((Line1Y2 - Line1Y1) * (Line1X1 - Line2X1))
            dAlongLine2 = dAlongLine2 / dDenominator
        End If

        If dAlongLine1 > 0 And dAlongLine1 < 1 And dAlongLine2 > 0 And dAlongLine2 < 1 Then
            TwoLineIntersect = True
        Else
            TwoLineIntersect = False
        End If
    End Function
    ''' <summary>
    ''' Keeps records that are neither null shapes nor flagged deleted in the table, renumbers them
    ''' from 1 and rebuilds the index offsets. Shape record Shx is paired with table row Shx purely
    ''' by position, so both files must hold records in the same order.
    ''' </summary>
    Public Sub Pack()
        Dim Shx As Integer
        Dim iOffset As Integer
        Dim dbfOffset As Integer
        Dim ContentLength As Integer
        Dim dShapeCount As Integer
        Dim bytData(3) As Byte
        Dim Keep As Boolean
        ' One dBASE row; rows are found only by arithmetic from dbfHeaderLength and
        ' dbfRecordlength, so both must match the table.
        Dim bytDBaseInfo(dbfRecordlength - 1) As Byte
        Dim TempShapeFile As System.IO.FileStream = Nothing
        Dim TempIndexFile As System.IO.FileStream = Nothing
        Dim TempDataFile As System.IO.FileStream = Nothing
        Dim FileName1 As String
        Dim FileName2 As String
        Dim FileName3 As String

        OpenStream(mvarShapeFile, ShapeFile, False)
        OpenStream(mvarShapeIndex, IndexFile, False)
        OpenStream(mvarShapeDBF, DataFile, False)
        'Get 3 temporary filenames
        FileName1 = My.Computer.FileSystem.GetTempFileName
        FileName2 = My.Computer.FileSystem.GetTempFileName
        FileName3 = My.Computer.FileSystem.GetTempFileName
        OpenStream(FileName1, TempShapeFile, True)
        OpenStream(FileName2, TempIndexFile, True)
        OpenStream(FileName3, TempDataFile, True)

        ' Sets mvarShapeType from the main header before the temporary headers are written.
        ShapeFile.Seek(32, System.IO.SeekOrigin.Begin)
        ShapeFile.Read(bytData, 0, 4)
        mvarShapeType = BitConverter.ToInt32(bytData, 0)
        WriteShapeHeader(TempIndexFile)
        WriteShapeHeader(TempShapeFile)

        Dim bytHeader() As Byte
        ' The table header is copied unchanged; its record count is patched once the kept rows are
        ' known.
        ReDim bytHeader(dbfHeaderLength - 1)
        DataFile.Seek(0, System.IO.SeekOrigin.Begin)
        DataFile.Read(bytHeader, 0, dbfHeaderLength)
        TempDataFile.Write(bytHeader, 0, dbfHeaderLength)
        TempIndexFile.Seek(100, System.IO.SeekOrigin.Begin)
        TempShapeFile.Seek(100, System.IO.SeekOrigin.Begin)
        '
        'Moving back - changes current record etc.
        '
        Dim Offset As Integer = 50
        For Shx = 1 To mvarShapeCount
            iOffset = 100 + (Shx - 1) * 8
            IndexFile.Seek(iOffset, System.IO.SeekOrigin.Begin)
            'Offset of Vertice information
            IndexFile.Read(bytData, 0, 4)
            Array.Reverse(bytData)
            iOffset = BitConverter.ToInt32(bytData, 0)

            'Content of shape record
            IndexFile.Read(bytData, 0, 4)
            Array.Reverse(bytData)
            ContentLength = BitConverter.ToInt32(bytData, 0)
            ' +8 skips the record number and content length to reach the shape type.
            ShapeFile.Seek(iOffset * 2 + 8, System.IO.SeekOrigin.Begin)
            ShapeFile.Read(bytData, 0, 4)
            Dim RecordType As Integer = BitConverter.ToInt32(bytData, 0)
            'Check if dBASE record should be deleted also!!!!!!!!!!
            dbfOffset = dbfHeaderLength + (dbfRecordlength * (Shx - 1))
            DataFile.Seek(dbfOffset, System.IO.SeekOrigin.Begin)
            DataFile.Read(bytDBaseInfo, 0, dbfRecordlength)
            If RecordType = eShapeType.shpNull Then
                Keep = False
            Else
                Keep = True
                ' A leading '*' (byte 42) is the dBASE deleted-row flag, and such a row is dropped
                ' together with its shape.
                If bytDBaseInfo(0) = 42 Then Keep = False
            End If
            If Keep Then
                dShapeCount = dShapeCount + 1
                TempDataFile.Write(bytDBaseInfo, 0, dbfRecordlength)
                'Read vertices from shape file
                If ContentLength < 0 OrElse iOffset < 0 OrElse CLng(iOffset) * 2 + CLng(ContentLength) * 2 + 8 > ShapeFile.Length Then
                    Throw New System.IO.InvalidDataException("Shape record " & Shx & " does not fit inside the shape file.")
                End If
                ShapeFile.Seek(iOffset * 2, System.IO.SeekOrigin.Begin)
                Dim bytVertices() As Byte
                ' The buffer holds the 8-byte record header plus the content, and the whole record
                ' is copied.
                ReDim bytVertices(ContentLength * 2 + 7)
                ShapeFile.Read(bytVertices, 0, ContentLength * 2 + 8)
                'Write Location to Temp ShapeFile
                bytData = BitConverter.GetBytes(dShapeCount)
                Array.Reverse(bytData)
                System.Buffer.BlockCopy(bytData, 0, bytVertices, 0, 4)
                'Write vertices to temp ShapeFile
                TempShapeFile.Write(bytVertices, 0, ContentLength * 2 + 8)
                '
                '---------------------------------------------------
                bytData = BitConverter.GetBytes(Offset)
                ' Index entry: the record's new offset in words, big-endian, followed by its
                ' unchanged content length.
                Array.Reverse(bytData)
                TempIndexFile.Write(bytData, 0, 4)
                'Write Length
                bytData = BitConverter.GetBytes(ContentLength)
                Array.Reverse(bytData)
                ' The next record starts after this content plus its 4-word header: content of 10
                ' words written at offset 50 puts the next record at 64.
                TempIndexFile.Write(bytData, 0, 4)
                '------
                Offset = Offset + ContentLength + 4
                '------------------------------------------------------
            End If
        Next

        'Change length of Temp shapefile data
        TempShapeFile.Seek(24, System.IO.SeekOrigin.Begin)
        ' Header byte 24 holds the file length in 16-bit words, big-endian. It is written after
        ' all records so Length is final, and Length is even because the header and every record
        ' are whole words.
        bytData = BitConverter.GetBytes(CInt(TempShapeFile.Length / 2))
        Array.Reverse(bytData)
        TempShapeFile.Write(bytData, 0, 4)

        TempIndexFile.Seek(24, System.IO.SeekOrigin.Begin)
        ' The index length is 100 bytes plus 8 per kept record, halved.
        bytData = BitConverter.GetBytes(CInt(TempIndexFile.Length / 2))
        Array.Reverse(bytData)
        TempIndexFile.Write(bytData, 0, 4)

        'Change length of Temp dBASE file
        TempDataFile.Seek(4, System.IO.SeekOrigin.Begin)
        ' dBASE keeps the row count at byte 4 in little-endian order, so the bytes are written
        ' without reversal.
        bytData = BitConverter.GetBytes(dShapeCount)
        TempDataFile.Write(bytData, 0, 4)

        ' Appends the dBASE end-of-file byte 0x1A; only the first byte of bytData is written.
        bytData(0) = 26
        TempDataFile.Seek(0, System.IO.SeekOrigin.End)
        TempDataFile.Write(bytData, 0, 1)

        ' All streams are closed before the delete and move below, which work on the file paths.
        CloseStream(ShapeFile, True)
        CloseStream(IndexFile, True)
        CloseStream(DataFile, True)
        CloseStream(TempShapeFile, True)
        CloseStream(TempIndexFile, True)
        CloseStream(TempDataFile, True)
        '
        'Remove old files
        My.Computer.FileSystem.DeleteFile(mvarShapeFile)
        ' Each original is deleted and its temporary file moved to the original path: shape file,
        ' then index, then table.
        My.Computer.FileSystem.MoveFile(FileName1, mvarShapeFile)
        My.Computer.FileSystem.DeleteFile(mvarShapeIndex)
        My.Computer.FileSystem.MoveFile(FileName2, mvarShapeIndex)
        My.Computer.FileSystem.DeleteFile(mvarShapeDBF)
        My.Computer.FileSystem.MoveFile(FileName3, mvarShapeDBF)

        ' The count is set to the kept records before CalculateMBR, MoveFirst and the ShapePacked
        ' event run.
        mvarShapeCount = dShapeCount
        CalculateMBR()
        MoveFirst()
        RaiseEvent ShapePacked()
    End Sub
End Class
