Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Math
Imports ArcShapeFileDLL.Vertices
Imports ArcShapeFileDLL.Vertice
Imports ArcShapeFileDLL.Part


Partial Public Class ShapeFiles
    Implements IDisposable


#Region "ESRI shapefile private functions"

    ''' <summary>
    ''' Parses one record, numbered from 1, into the shared per-record state: bounds, point and part
    ''' counts, the raw content bytes in mvarVerticeData, mvarParts and, unless FastRead is set,
    ''' mvarVertices. It locates the record through the index file, checks the big-endian content
    ''' length, then decodes the little-endian content by shape family. A failed seek or a bad
    ''' length sets mvarCurrentRecord to 0 and returns with the summary values reset.
    ''' </summary>
    Private Sub ReadShapeRecord(ByVal Record As Integer)
        'This private procedure reads a record from the Shapefile.

        Dim RLength As Integer, IBuffer() As Byte
        Dim lPosition As Integer, Pos As Integer
        Dim PartIndex As Int16
        Dim PointIndex As Integer, PartNumber As Integer
        Dim X1 As Double = Nothing
        Dim Y1 As Double = Nothing
        Dim Z1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim X3 As Double
        Dim Y3 As Double
        Dim M1 As Double
        Dim M2 As Double
        Dim Dirn As Double
        Dim Area As Double
        Dim PartLine As Double, HalfPartLine As Double
        Dim PartStart As Integer, PartEnd As Integer
        Dim MX1 As Double, MY1 As Double
        Dim Perim As Double
        Dim MPBounds As Double
        Dim Crossings As Double
        Dim CrossprodArea As Double
        Dim CrosssumX As Double
        Dim CrosssumY As Double
        Dim Angle As Double

        ' Four-byte scratch buffer for the big-endian integers in the index entry and the record
        ' header.
        ReDim IBuffer(3)

        Call OpenStream(mvarShapeFile, ShapeFile, False)
        Call OpenStream(mvarShapeIndex, IndexFile, False)

        ' The summary values are reset before anything is read, so an empty, unreadable or null
        ' record never reports the previous record's area, centroid or perimeter; DBNull marks
        ' them as unknown.
        mvarShapeArea = System.DBNull.Value
        mvarCentroidX = System.DBNull.Value
        mvarCentroidY = System.DBNull.Value
        mvarPerimeter = System.DBNull.Value

        mvarNoOfParts = 0
        mvarNoOfPoints = 0
        mvarShapeXMin = 0
        mvarShapeYMin = 0
        mvarShapeXMax = 0
        mvarShapeYMax = 0
        mvarShapeZMin = 0
        mvarShapeZMax = 0
        ' The M bounds start as DBNull; only an M block that is actually read replaces them.
        mvarShapeMMin = System.DBNull.Value
        mvarShapeMMax = System.DBNull.Value

        ' Disables any active error handler in this procedure, so a read past the end of
        ' mvarVerticeData raises to the caller.
        On Error GoTo 0


        ' Each index entry is 8 bytes, placed after the 100-byte header, and starts with the
        ' record's offset in 16-bit words, big-endian, hence the Reverse. Doubling gives bytes,
        ' and adding 4 skips the record number to land on the content length. For record 3 the
        ' entry is at 116; an offset of 60 words gives 124.
        If Record > 1 Then
            Pos = (Record - 1) * 8 + 100
            IndexFile.Seek(Pos, SeekOrigin.Begin)
            IndexFile.Read(IBuffer, 0, 4)
            Array.Reverse(IBuffer)
            lPosition = (BitConverter.ToInt32(IBuffer, 0) * 2) + 4
        Else
            ' Record 1 always follows the 100-byte header, so its content length is at 104 without
            ' an index lookup.
            lPosition = 104
        End If
        Call CloseStream(IndexFile, False)

        ' Seek returns the new absolute position; a result of 0 is treated as an unusable offset.
        lPosition = ShapeFile.Seek(lPosition, System.IO.SeekOrigin.Begin)


        If lPosition = 0 Then 'something has gone badly wrong
            CloseStream(ShapeFile, False)
            mvarCurrentRecord = 0
            Exit Sub
        End If

        ' The content length is big-endian in 16-bit words, so 10 means 20 bytes. It must be
        ' positive and fit in the bytes left after the current position, so a truncated file is
        ' rejected before the buffer is allocated.
        ShapeFile.Read(IBuffer, 0, 4)
        Array.Reverse(IBuffer)
        RLength = BitConverter.ToInt32(IBuffer, 0)
        If RLength <= 0 OrElse RLength > (ShapeFile.Length - ShapeFile.Position) \ 2 Then
            Call CloseStream(ShapeFile, False)
            mvarCurrentRecord = 0
            Exit Sub
        End If

        ' The buffer holds the whole record content: the shape type at 0, X and Y at 4 and 12, and
        ' for box-based types the box maxima at 20 and 28, the part count at 36 and the point
        ' count at 40.
        ReDim mvarVerticeData(RLength * 2 - 1)
        ShapeFile.Read(mvarVerticeData, 0, RLength * 2)

        mvarRecordShapeType = BitConverter.ToInt32(mvarVerticeData, 0)

        ' The file is closed before decoding; every later step works from mvarVerticeData alone.
        Call CloseStream(ShapeFile, False)

        ' A null shape carries only its type, so the method returns with the reset summaries; this
        ' exit skips the vertex summary and the mvarVerticeChange reset at the end.
        If mvarRecordShapeType = eShapeType.shpNull Then

            Exit Sub

        End If

        ' In FastRead mode no vertices are added below, but counts, bounds, perimeter, area and
        ' centroids are still computed from the raw bytes.
        If mvarReadmode = eReadMode.FastRead Then mvarVertices.ReadMode = eReadMode.FastRead

    ShapeType:
        ' For point types these two doubles are the point itself; for every other type they are
        ' the minimum corner of the record's box.
        mvarShapeXMin = BitConverter.ToDouble(mvarVerticeData, 4)
        mvarShapeYMin = BitConverter.ToDouble(mvarVerticeData, 12)

        Select Case mvarRecordShapeType

            Case eShapeType.shpPoint
                ' A point's box collapses to the point, and the point is its own centroid.
                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin
                If mvarReadmode <> eReadMode.FastRead Then
                    With mvarVertices.AddVertice(mvarShapeXMax, mvarShapeYMax, 0, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                    End With
                End If
                mvarNoOfPoints = 1
                mvarCentroidX = mvarShapeXMin
                mvarCentroidY = mvarShapeYMin
            Case eShapeType.shpPointM
                ' PointM stores its measure right after X and Y. NaN is replaced by the -1.1E+38
                ' sentinel, which the later test against -1.0E+38 turns into a DBNull M range.
                mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin
                If mvarShapeMMin Is System.DBNull.Value Then mvarShapeMMin = -1.1E+38
                If mvarShapeMMin.ToString = "NaN" Then mvarShapeMMin = -1.1E+38
                mvarShapeMMax = mvarShapeMMin

                If mvarReadmode <> eReadMode.FastRead Then
                    With mvarVertices.AddVertice(mvarShapeXMax, mvarShapeYMax, 0, mvarShapeMMin, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                    End With
                End If
                mvarNoOfPoints = 1
                mvarCentroidX = mvarShapeXMin
                mvarCentroidY = mvarShapeYMin

            Case eShapeType.shpPointZ
                ' PointZ stores Z at 20 and M at 28; both ranges collapse to the single value.
                mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, 28)

                If mvarShapeMMin Is System.DBNull.Value Then mvarShapeMMin = -1.1E+38
                If mvarShapeMMin.ToString = "NaN" Then mvarShapeMMin = -1.1E+38

                mvarShapeXMax = mvarShapeXMin
                mvarShapeYMax = mvarShapeYMin
                mvarShapeMMax = mvarShapeMMin
                mvarShapeZMax = mvarShapeZMin

                If mvarReadmode <> eReadMode.FastRead Then
                    With mvarVertices.AddVertice(mvarShapeXMin, mvarShapeYMin, 0, mvarShapeMMin, mvarShapeZMin, Vertices.crpPartType.shpTriangleStrip, Nothing)
                    End With
                End If
                mvarNoOfPoints = 1
                mvarCentroidX = mvarShapeXMin
                mvarCentroidY = mvarShapeYMin

            Case eShapeType.shpMultiPoint, eShapeType.shpMultiPointM, eShapeType.shpMultiPointZ

                ' Multipoint content has the box maxima at 20 and 28 and the point count at 36,
                ' with no parts index, so the XY pairs start at 40 and take 16 bytes each.
                mvarShapeXMax = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeYMax = BitConverter.ToDouble(mvarVerticeData, 28)
                mvarNoOfPoints = BitConverter.ToInt32(mvarVerticeData, 36)
                mvarCentroidX = 0
                mvarCentroidY = 0

                Pos = 40
                For PointIndex = 1 To mvarNoOfPoints
                    X1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                    Y1 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)
                    If mvarReadmode <> eReadMode.FastRead Then
                        With mvarVertices.AddVertice(X1, Y1, PointIndex, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                        End With
                    End If

                    Pos = Pos + 16

                    mvarCentroidX += X1
                    mvarCentroidY += Y1

                Next PointIndex

                ' The centroid is the plain mean of the points: (0,0), (2,0) and (1,3) give (1,1).
                mvarCentroidX = mvarCentroidX / mvarNoOfPoints
                mvarCentroidY = mvarCentroidY / mvarNoOfPoints

                ' This tests mvarShapeType, the file's type, not the record's own type. After the
                ' XY block, which ends at 40 + 16 × count, come the Z range and then one Z per
                ' point, applied to vertices 1 to count in order.
                If mvarShapeType = eShapeType.shpMultiPointZ Then


                    mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, 40 + (mvarNoOfPoints * 16))
                    mvarShapeZMax = BitConverter.ToDouble(mvarVerticeData, 48 + (mvarNoOfPoints * 16))
                    Pos = Pos + 16

                    If mvarReadmode <> eReadMode.FastRead Then
                        For PointIndex = 1 To mvarNoOfPoints
                            Z1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                            mvarVertices(PointIndex).Z_Cord = Z1
                            Pos = Pos + 8
                        Next PointIndex
                    Else
                        ' Pos is still advanced past the Z values in FastRead mode, so the M block
                        ' is found at the right offset.
                        Pos = Pos + (mvarNoOfPoints * 8)
                    End If

                End If

                If (mvarShapeType = eShapeType.shpMultiPointZ) Or (mvarShapeType = eShapeType.shpMultiPointM) Then

                    ' The M block is optional; it is read only when bytes remain after Pos.
                    If (RLength * 2) > Pos Then

                        mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, Pos)

                        If mvarShapeMMin Is System.DBNull.Value Then mvarShapeMMin = -1.1E+38
                        If mvarShapeMMin.ToString = "NaN" Then mvarShapeMMin = -1.1E+38


                        mvarShapeMMax = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                        If mvarShapeMMax Is System.DBNull.Value Then mvarShapeMMax = -1.1E+38
                        If mvarShapeMMax.ToString = "NaN" Then mvarShapeMMax = -1.1E+38

                        Pos = Pos + 16

                        If mvarReadmode <> eReadMode.FastRead Then
                            For PointIndex = 1 To mvarNoOfPoints
                                M1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                                If DBNull.Value.Equals(M1) Then M1 = -1.1E+38
                                If M1.ToString = "NaN" Then M1 = -1.1E+38


                                ' Measures at or below -1.0E+38, including NaN, are not stored on
                                ' the vertex.
                                If M1 > -1.0E+38 Then mvarVertices(PointIndex).Measure = M1
                                Pos = Pos + 8
                            Next PointIndex
                        Else
                            Pos = Pos + (mvarNoOfPoints * 8)
                        End If

                    End If

                End If

            Case eShapeType.shpPolyLine, eShapeType.shpPolyLineZ, eShapeType.shpPolyLineM
                mvarShapeXMax = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeYMax = BitConverter.ToDouble(mvarVerticeData, 28)
                ' Polyline content has the box maxima at 20 and 28, the part count at 36 and the
                ' point count at 40, then one 4-byte zero-based start index per part from offset
                ' 44.
                mvarNoOfParts = BitConverter.ToInt32(mvarVerticeData, 36)
                mvarNoOfPoints = BitConverter.ToInt32(mvarVerticeData, 40)

                ' A record with no parts or no points is downgraded to a null shape before
                ' anything is added to mvarParts.
                If mvarNoOfParts = 0 Or mvarNoOfPoints = 0 Then
                    mvarRecordShapeType = eShapeType.shpNull
                    Exit Sub
                End If

                'get the Parts index
                Pos = 44

                For PartNumber = 1 To mvarNoOfParts
                    PartLine = BitConverter.ToInt32(mvarVerticeData, Pos)
                    ' Begins becomes 1-based, and the previous part ends at the vertex just before
                    ' this start, which as a 1-based number equals the zero-based start. Starts 0
                    ' and 4 in a 7-point record give parts 1..4 and 5..7.
                    mvarParts.Add(PartLine + 1)

                    If PartNumber > 1 Then
                        mvarParts(PartNumber - 1).Ends = PartLine
                    End If
                    Pos = Pos + 4

                Next PartNumber

                ' After the loop PartNumber is NoOfParts + 1, so this closes the last part at the
                ' final point.
                mvarParts(PartNumber - 1).Ends = mvarNoOfPoints
                mvarPerimeter = 0

                'increment this array to store Max & Min X & Y for each part
                For PartNumber = 1 To mvarNoOfParts
                    With mvarParts(PartNumber)

                        ' Pos now points at the first vertex of this part; the XY block starts
                        ' right after the parts index.
                        PartStart = Pos

                        Perim = 0

                        X1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                        Y1 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)
                        If mvarReadmode <> eReadMode.FastRead Then
                            With mvarVertices.AddVertice(X1, Y1, PartNumber, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                            End With
                        End If

                        mvarPartXMin = X1
                        mvarPartXMax = X1
                        mvarPartYMin = Y1
                        mvarPartYMax = Y1

                        ' The first pass walks the part's segments, summing their lengths and
                        ' growing the part's box; mvarPartXMin and its siblings are scratch values
                        ' shared with the hole test.
                        For PointIndex = .Begins + 1 To .Ends
                            Pos = Pos + 16
                            X2 = BitConverter.ToDouble(mvarVerticeData, Pos)
                            Y2 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                            Perim = Perim + Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)

                            If mvarReadmode <> eReadMode.FastRead Then
                                With mvarVertices.AddVertice(X2, Y2, PartNumber, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)

                                End With
                            End If

                            mvarPartXMin = Math.Min(mvarPartXMin, X2)
                            mvarPartYMin = Math.Min(mvarPartYMin, Y2)
                            mvarPartXMax = Math.Max(mvarPartXMax, X2)
                            mvarPartYMax = Math.Max(mvarPartYMax, Y2)

                            X1 = X2 : Y1 = Y2

                        Next PointIndex

                        ' The inner loop leaves Pos on the part's last vertex; stepping 16 more
                        ' puts it on the next part's first vertex, which is saved in PartEnd.
                        Pos = Pos + 16
                        PartEnd = Pos

                        mvarPerimeter += Perim
                        .MBRXMax = mvarPartXMax
                        .MBRXMin = mvarPartXMin
                        .MBRYMax = mvarPartYMax
                        .MBRYMin = mvarPartYMin
                        .Perimeter = Perim
                        .IsHole = False
                        .Area = 0
                        ' The second pass puts the part's centroid at the point halfway along its
                        ' length. For (0,0), (4,0), (4,2) the length is 6 and the half is 3; the
                        ' first segment brings the running total to 4, past 3, so the point lies 4
                        ' - (4 - 3) = 3 along that segment in the direction of Angle. A one-vertex
                        ' part never enters the loop and keeps a 0 centroid.
                        PartLine = Perim / 2
                        HalfPartLine = 0
                        Pos = PartStart
                        For PointIndex = .Begins + 1 To .Ends
                            X1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                            Y1 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)
                            Pos = Pos + 16
                            X2 = BitConverter.ToDouble(mvarVerticeData, Pos)
                            Y2 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                            Perim = Sqrt((X1 - X2) ^ 2 + (Y2 - Y1) ^ 2)
                            HalfPartLine = HalfPartLine + Perim
                            If HalfPartLine > PartLine Then

                                Angle = GetVerticeAngle(X1, Y1, X2, Y2)

                                .CentroidX = X1 + Cos(Angle) * (Perim - (HalfPartLine - PartLine))
                                .CentroidY = Y1 + Sin(Angle) * (Perim - (HalfPartLine - PartLine))

                                Exit For

                            End If
                        Next PointIndex
                        ' Resumes from the first vertex of the next part, since the second pass
                        ' may have stopped part-way.
                        Pos = PartEnd
                    End With
                Next PartNumber

                ' The shape's centroid is the unweighted mean of the part centroids, so part
                ' centroids (0,0) and (10,0) give (5,0) whatever the part lengths.
                mvarCentroidX = 0
                mvarCentroidY = 0
                For PartNumber = 1 To mvarParts.Count
                    mvarCentroidX += mvarParts(PartNumber).CentroidX
                    mvarCentroidY += mvarParts(PartNumber).CentroidY
                Next PartNumber
                mvarCentroidX = mvarCentroidX / mvarParts.Count
                mvarCentroidY = mvarCentroidY / mvarParts.Count

                If mvarRecordShapeType = eShapeType.shpPolyLineZ Then

                    mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, Pos)
                    mvarShapeZMax = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                    Pos = Pos + 16

                    ' The Z block follows the XY block: the Z range, then one Z per point. X1 and
                    ' Y1 are reused as the running Z minimum and maximum of the current part,
                    ' restarting at each Begins and stored at each Ends; this relies on the parts
                    ' covering 1 to NoOfPoints in order.
                    PartIndex = 1

                    For PointIndex = 1 To mvarNoOfPoints
                        Z1 = BitConverter.ToDouble(mvarVerticeData, Pos)

                        If mvarReadmode <> eReadMode.FastRead Then
                            mvarVertices(PointIndex).Z_Cord = Z1
                        End If
                        Pos = Pos + 8
                        With mvarParts(PartIndex)
                            If .Begins = PointIndex Then
                                X1 = Z1 : Y1 = Z1
                            Else
                                X1 = Min(X1, Z1) : Y1 = Max(Y1, Z1)
                            End If
                            If .Ends = PointIndex Then
                                .zMin = X1 : .zMax = Y1
                                PartIndex = PartIndex + 1
                            End If
                        End With

                    Next PointIndex


                End If

                ' The M block is optional, so it is read only when bytes remain; measures at or
                ' below -1.0E+38, including NaN, count as missing.
                If (Pos < RLength * 2) AndAlso
                    ((mvarRecordShapeType = eShapeType.shpPolyLineM) Or (mvarRecordShapeType = eShapeType.shpPolyLineZ)) Then

                    mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, Pos)
                    If mvarShapeMMin Is System.DBNull.Value Then mvarShapeMMin = -1.1E+38
                    If mvarShapeMMin.ToString = "NaN" Then mvarShapeMMin = -1.1E+38

                    mvarShapeMMax = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                    If mvarShapeMMax Is System.DBNull.Value Then mvarShapeMMax = -1.1E+38
                    If mvarShapeMMax.ToString = "NaN" Then mvarShapeMMax = -1.1E+38

                    Pos = Pos + 16

                    PartIndex = 1
                    For PointIndex = 1 To mvarNoOfPoints
                        M1 = BitConverter.ToDouble(mvarVerticeData, Pos)

                        If DBNull.Value.Equals(M1) Then M1 = -1.1E+38
                        If M1.ToString = "NaN" Then M1 = -1.1E+38

                        If mvarReadmode <> eReadMode.FastRead Then
                            If M1 > -1.0E+38 Then mvarVertices(PointIndex).Measure = M1
                        End If
                        Pos = Pos + 8
                        With mvarParts(PartIndex)
                            If .Begins = PointIndex Then
                                X1 = M1 : Y1 = M1
                            Else
                                X1 = Min(X1, M1) : Y1 = Max(Y1, M1)
                            End If
                            If .Ends = PointIndex Then
                                ' A missing measure anywhere in the part pulls the running minimum
                                ' down to the sentinel, so MeasureMin stays DBNull while
                                ' MeasureMax can still be set.
                                If X1 > -1.0E+38 Then .MeasureMin = X1
                                If Y1 > -1.0E+38 Then .MeasureMax = Y1
                                PartIndex = PartIndex + 1
                            End If
                        End With

                    Next PointIndex
                End If

            Case eShapeType.shpPolygon, eShapeType.shpPolygonZ, eShapeType.shpPolygonM, eShapeType.shpMultiPatch

                mvarShapeXMax = BitConverter.ToDouble(mvarVerticeData, 20)
                mvarShapeYMax = BitConverter.ToDouble(mvarVerticeData, 28)
                ' Polygons and multipatches share the polyline header layout and parts index.
                mvarNoOfParts = BitConverter.ToInt32(mvarVerticeData, 36)
                mvarNoOfPoints = BitConverter.ToInt32(mvarVerticeData, 40)

                If mvarNoOfParts = 0 Or mvarNoOfPoints = 0 Then
                    mvarRecordShapeType = eShapeType.shpNull
                    Exit Sub
                End If

                'get the Parts index
                Pos = 44
                For PartNumber = 1 To mvarNoOfParts
                    PartLine = BitConverter.ToInt32(mvarVerticeData, Pos)
                    mvarParts.Add(PartLine + 1)

                    If PartNumber > 1 Then
                        mvarParts(PartNumber - 1).Ends = PartLine
                    End If
                    Pos = Pos + 4
                Next PartNumber

                mvarParts(PartNumber - 1).Ends = mvarNoOfPoints

                ' Multipatch part types follow the parts index, 4 bytes each, so the points begin
                ' after them; this checks the file's type, not the record's.
                If mvarShapeType = eShapeType.shpMultiPatch Then
                    'get the Part type data
                    For PartNumber = 1 To mvarNoOfParts
                        PartLine = BitConverter.ToInt32(mvarVerticeData, Pos)
                        Pos = Pos + 4
                        mvarParts(PartNumber).PartType = PartLine
                    Next PartNumber

                End If


                'increment this array to store Max & Min X & Y for each part
                mvarPerimeter = 0
                For PartNumber = 1 To mvarNoOfParts
                    With mvarParts(PartNumber)
                        Perim = 0
                        ' PartLine is the ring's point count minus one.
                        PartLine = .Ends - .Begins
                        Area = 0
                        CrosssumX = 0
                        CrosssumY = 0
                        CrossprodArea = 0

                        ' The ring's first vertex is the fixed apex of a triangle fan. Each
                        ' iteration reads the next two vertices into (X2,Y2) and (M1,M2), then
                        ' steps Pos back 16 so the second of them becomes the first of the next
                        ' triangle.
                        X1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                        Y1 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                        If mvarReadmode <> eReadMode.FastRead Then
                            With mvarVertices.AddVertice(X1, Y1, PartNumber, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                            End With
                        End If

                        mvarPartXMin = X1
                        mvarPartXMax = X1
                        mvarPartYMin = Y1
                        mvarPartYMax = Y1

                        ' A ring of n points gives n - 2 triangles. The first edge is added once,
                        ' on the first iteration, then each later edge, so Perim covers every edge
                        ' and every vertex is added exactly once.
                        For PointIndex = 1 To (PartLine - 1)
                            Pos = Pos + 16
                            X2 = BitConverter.ToDouble(mvarVerticeData, Pos)
                            Y2 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                            If PointIndex = 1 Then
                                Perim = Perim + Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
                                If mvarReadmode <> eReadMode.FastRead Then
                                    With mvarVertices.AddVertice(X2, Y2, PartNumber, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                                    End With
                                End If
                            End If

                            mvarPartXMin = Math.Min(mvarPartXMin, X2)
                            mvarPartYMin = Math.Min(mvarPartYMin, Y2)
                            mvarPartXMax = Math.Max(mvarPartXMax, X2)
                            mvarPartYMax = Math.Max(mvarPartYMax, Y2)

                            Pos = Pos + 16
                            M1 = BitConverter.ToDouble(mvarVerticeData, Pos)
                            M2 = BitConverter.ToDouble(mvarVerticeData, Pos + 8)
                            If mvarReadmode <> eReadMode.FastRead Then
                                With mvarVertices.AddVertice(M1, M2, PartNumber, Nothing, Nothing, Vertices.crpPartType.shpTriangleStrip, Nothing)
                                End With
                            End If

                            mvarPartXMin = Math.Min(mvarPartXMin, M1)
                            mvarPartYMin = Math.Min(mvarPartYMin, M2)
                            mvarPartXMax = Math.Max(mvarPartXMax, M1)
                            mvarPartYMax = Math.Max(mvarPartYMax, M2)

                            Pos = Pos - 16
                            ' Dirn is twice the signed area of the fan triangle and is negative
                            ' when the triangle turns clockwise. Weighting the triangle's
                            ' coordinate sum by it lets the ring centroid come out as CrosssumX /
                            ' (3 × CrossprodArea).
                            Dirn = (X2 - X1) * (M2 - Y1) - (M1 - X1) * (Y2 - Y1)  ' (x - sx)*(ny - sy) - (nx - sx)*(y - sy)
                            CrosssumX = CrosssumX + (Dirn * (X1 + X2 + M1))
                            CrosssumY = CrosssumY + (Dirn * (Y1 + Y2 + M2))
                            CrossprodArea = CrossprodArea + Dirn

                            Perim = Perim + Sqrt((X2 - M1) ^ 2 + (Y2 - M2) ^ 2)

                        Next PointIndex

                        Pos = Pos + (16 * 2)

                        mvarPerimeter += Perim
                        .MBRXMax = mvarPartXMax
                        .MBRXMin = mvarPartXMin
                        .MBRYMax = mvarPartYMax
                        .MBRYMin = mvarPartYMin
                        .Perimeter = Perim
                        MX1 += CrosssumX
                        MY1 += CrosssumY
                        MPBounds += CrossprodArea   'the cross products of all the rings sum to the bounded enclosure of the polygon, holes taken off
                        ' The clockwise unit square (0,0), (0,1), (1,1), (1,0), (0,0) gives Dirn
                        ' values -1, -1 and 0. That makes CrossprodArea -2, Area 1, CrosssumX and
                        ' CrosssumY -3, and the centroid (0.5, 0.5).
                        .Area = CrossprodArea * 0.5 * -1.0#
                        ' Anticlockwise rings get a negative Area, so the running total subtracts
                        ' them from the clockwise rings.
                        If IsDBNull(mvarShapeArea) Then mvarShapeArea = .Area Else mvarShapeArea += .Area


                        ' A degenerate ring with a zero cross sum keeps its default centroid
                        ' instead of dividing by zero.
                        If CrossprodArea <> 0 Then
                            .CentroidX = (CrosssumX / (CrossprodArea * 3))
                            .CentroidY = (CrosssumY / (CrossprodArea * 3))
                        End If
                        ' A positive cross sum means anticlockwise, which is treated as a hole.
                        If CrossprodArea > 0 Then
                            .Direction = eDirection.ANTICLOCKWISE
                            .IsHole = True
                        Else
                            .Direction = eDirection.Clockwise
                            .IsHole = False
                        End If

                        ' A single ring is never marked as a hole, whatever its direction.
                        If mvarNoOfParts = 1 Then .IsHole = False

                    End With
                Next PartNumber

                ' The shape's centroid combines every ring's sums, so holes pull it away with the
                ' opposite sign. It stays DBNull when any of the three totals is exactly zero.
                If (MX1 <> 0) And (MPBounds <> 0) And (MY1 <> 0) Then
                    mvarCentroidX = (MX1 / (MPBounds * 3))
                    mvarCentroidY = (MY1 / (MPBounds * 3))
                End If


                ' The same Z block and per-part Z range pass as for polylines.
                If (mvarRecordShapeType = eShapeType.shpPolygonZ) Or (mvarRecordShapeType = eShapeType.shpMultiPatch) Then

                    mvarShapeZMin = BitConverter.ToDouble(mvarVerticeData, Pos)
                    mvarShapeZMax = BitConverter.ToDouble(mvarVerticeData, Pos + 8)

                    Pos = Pos + 16

                    PartIndex = 1

                    For PointIndex = 1 To mvarNoOfPoints
                        Z1 = BitConverter.ToDouble(mvarVerticeData, Pos)

                        If mvarReadmode <> eReadMode.FastRead Then
                            mvarVertices(PointIndex).Z_Cord = Z1
                        End If
                        Pos = Pos + 8
                        With mvarParts(PartIndex)
                            If .Begins = PointIndex Then
                                X1 = Z1 : Y1 = Z1
                            Else
                                X1 = Min(X1, Z1) : Y1 = Max(Y1, Z1)
                            End If
                            If .Ends = PointIndex Then
                                .zMin = X1 : .zMax = Y1
                                PartIndex = PartIndex + 1
                            End If
                        End With


                    Next PointIndex

                End If
                ' An optional M block, handled as for polylines.
                If (Pos < RLength * 2) AndAlso
                   ((mvarRecordShapeType = eShapeType.shpPolygonM Or _
                    mvarRecordShapeType = eShapeType.shpPolygonZ Or _
                    mvarRecordShapeType = eShapeType.shpMultiPatch)) Then


                    mvarShapeMMin = BitConverter.ToDouble(mvarVerticeData, Pos)
                    If mvarShapeMMin Is System.DBNull.Value Then mvarShapeMMin = -1.1E+38
                    If mvarShapeMMin.ToString = "NaN" Then mvarShapeMMin = -1.1E+38


                    mvarShapeMMax = BitConverter.ToDouble(mvarVerticeData, Pos + 8)
                    If mvarShapeMMax Is System.DBNull.Value Then mvarShapeMMax = -1.1E+38
                    If mvarShapeMMax.ToString = "NaN" Then mvarShapeMMax = -1.1E+38

                    Pos = Pos + 16

                    PartIndex = 1

                    For PointIndex = 1 To mvarNoOfPoints
                        M1 = BitConverter.ToDouble(mvarVerticeData, Pos)

                        If DBNull.Value.Equals(M1) Then M1 = -1.1E+38
                        If M1.ToString = "NaN" Then M1 = -1.1E+38

                        If mvarReadmode <> eReadMode.FastRead Then
                            If M1 > -1.0E+38 Then mvarVertices(PointIndex).Measure = M1
                        End If
                        Pos = Pos + 8
                        With mvarParts(PartIndex)
                            If .Begins = PointIndex Then
                                X1 = M1 : Y1 = M1
                            Else
                                X1 = Min(X1, M1) : Y1 = Max(Y1, M1)
                            End If
                            If .Ends = PointIndex Then
                                If X1 > -1.0E+38 Then .MeasureMin = X1
                                If Y1 > -1.0E+38 Then .MeasureMax = Y1
                                PartIndex = PartIndex + 1
                            End If
                        End With

                    Next PointIndex

                End If
        End Select


        ' Copies the record summary onto mvarVertices. In each nested single-line If the Else
        ' belongs to the inner If: a sentinel M bound becomes DBNull, while a bound that is still
        ' DBNull leaves the existing mMin or mMax untouched.
        With mvarVertices
            .NoOfPoints = mvarNoOfPoints
            .NoOfParts = mvarNoOfParts
            .xMin = mvarShapeXMin : .yMin = mvarShapeYMin : .zMin = mvarShapeZMin
            If Not IsDBNull(mvarShapeMMin) Then If mvarShapeMMin > -1.0E+38 Then .mMin = mvarShapeMMin Else .mMin = DBNull.Value
            .xMax = mvarShapeXMax : .yMax = mvarShapeYMax : .zMax = mvarShapeZMax
            If Not IsDBNull(mvarShapeMMax) Then If mvarShapeMMax > -1.0E+38 Then .mMax = mvarShapeMMax Else .mMax = DBNull.Value
        End With


        ' With a single part, its end, box, and Z and M ranges are overwritten from the
        ' shape-level values just stored.
        If mvarParts.Count = 1 Then
            With mvarParts.Item(1)
                .Ends = mvarNoOfPoints
                .MBRXMin = mvarVertices.xMin : .MBRXMax = mvarVertices.xMax
                .MBRYMin = mvarVertices.yMin : .MBRYMax = mvarVertices.yMax
                .zMin = mvarVertices.zMin : .zMax = mvarVertices.zMax
                .MeasureMin = mvarVertices.mMin : .MeasureMax = mvarVertices.mMax
            End With
        End If

        ' An optional hole re-check. The outer ring is taken to be the last part whose box extends
        ' any side of the running box: parts with boxes [0,10]×[0,10] then [-1,5]×[0,3] select
        ' part 2, because its XMin is lower. The area is then rebuilt from 0.
        If mvarTestForHole Then
            If (mvarNoOfParts > 1) Then
                With mvarParts.Item(1)
                    mvarPartXMin = .MBRXMin : mvarPartXMax = .MBRXMax : mvarPartYMin = .MBRYMin : mvarPartYMax = .MBRYMax
                End With

                'find the extreme MBR
                PartIndex = 1
                For PartNumber = 2 To mvarNoOfParts
                    With mvarParts.Item(PartNumber)
                        If mvarPartXMin > .MBRXMin Then mvarPartXMin = .MBRXMin : PartIndex = PartNumber
                        If mvarPartYMin > .MBRYMin Then mvarPartYMin = .MBRYMin : PartIndex = PartNumber
                        If mvarPartXMax < .MBRXMax Then mvarPartXMax = .MBRXMax : PartIndex = PartNumber
                        If mvarPartYMax < .MBRYMax Then mvarPartYMax = .MBRYMax : PartIndex = PartNumber
                    End With
                Next PartNumber

                mvarShapeArea = 0
                For PartNumber = 1 To mvarNoOfParts
                    Crossings = 0
                    With mvarParts(PartNumber)
                        ' For each ring flagged as a hole, its vertex whose X equals its box XMax
                        ' is tested against the edges of the chosen outer ring, counting the edges
                        ' for which FindCrossover returns True.
                        If .IsHole Then

                            ' Reads mvarVertices, which this method does not fill in FastRead
                            ' mode.
                            For PointIndex = .Begins To .Ends
                                If mvarVertices(PointIndex).X_Cord = .MBRXMax Then
                                    X1 = mvarVertices(PointIndex).X_Cord
                                    Y1 = mvarVertices(PointIndex).Y_Cord
                                    Exit For
                                End If
                            Next PointIndex
                            X2 = mvarVertices(mvarParts.Item(PartIndex).Begins).X_Cord
                            Y2 = mvarVertices(mvarParts.Item(PartIndex).Begins).Y_Cord
                            'loop through each polygon and test for crossover edges
                            With mvarParts(PartIndex)
                                For PointIndex = .Begins + 1 To .Ends
                                    With mvarVertices(PointIndex)
                                        ' An edge is skipped when its end vertex shares an X or a
                                        ' Y with the test point, or repeats the previous vertex.
                                        X3 = .X_Cord : Y3 = .Y_Cord

                                        'skip points
                                        If X1 <> X3 AndAlso Y1 <> Y3 AndAlso
                                          ((X2 <> X3) Or (Y2 <> Y3)) Then
                                            'test for crossovers
                                            If FindCrossover(X1, Y1, X2, Y2, X3, Y3, Nothing) Then
                                                Crossings = Crossings + 1
                                            End If
                                        End If
                                        X2 = X3
                                        Y2 = Y3
                                    End With
                                Next PointIndex
                            End With

                            'update the shapes area
                            If ((Crossings Mod 2 = 0) Or (Crossings = 0)) Then
                                ' An even count, including zero, clears the hole flag and adds the
                                ' ring's magnitude, since subtracting its negative Area adds it.
                                If (.IsHole) Then
                                    mvarShapeArea = mvarShapeArea - .Area
                                End If
                                .IsHole = False
                            Else

                                ' An odd count keeps the ring a hole, and its negative Area
                                ' subtracts its magnitude.
                                If .IsHole Then
                                    mvarShapeArea = mvarShapeArea + .Area
                                End If
                            End If

                        Else
                            ' Rings not flagged as holes add their Area as it is.
                            mvarShapeArea = mvarShapeArea + .Area
                        End If

                    End With
                Next PartNumber
            End If
        End If


        If mvarReadmode = eReadMode.FastRead Then mvarVertices.NoOfPoints = mvarNoOfPoints

        ' Cleared only when decoding runs to the end; the early exits above return before this
        ' line.
        mvarVerticeChange = False

    End Sub

#End Region


End Class
