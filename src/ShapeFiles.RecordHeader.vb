Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class ShapeFiles
    Implements IDisposable
    ''' <summary>
    ''' Declared without a type, so it is Object and can hold DBNull when the record has no such
    ''' value.
    ''' </summary>
    Private mvarShapeArea
    Private mvarCentroidX
    Private mvarCentroidY
    Private mvarPerimeter
    Private mvarShapeZMin As Double
    Private mvarShapeZMax As Double
    ''' <summary>
    ''' Object rather than Double, so M can be DBNull when it is absent or marked as no data.
    ''' </summary>
    Private mvarShapeMMin
    Private mvarShapeMMax

    ''' <summary>
    ''' Throws InvalidDataException on a negative count, or on a record that runs past its content
    ''' or past the end of the shape file; otherwise it changes nothing.
    ''' </summary>
    Private Sub CheckRecordCounts(ByVal NoOfParts As Integer, ByVal NoOfPoints As Integer, _
                                  ByVal ContentLength As Integer, ByVal RecordOffset As Integer)
        'The parts and points of a record must lie within its content, and the content within the shape file
        Dim lngContentBytes As Long = 2L * ContentLength
        ' Sizes are widened to Long so a corrupt count cannot overflow Int32 before the compare.
        ' ContentLength counts 16-bit words, and the record must fit in the bytes after its
        ' content length field at RecordOffset. Each part needs a 4-byte index and each point 16
        ' bytes for X and Y. For example, ContentLength 28 gives 56 bytes, so 1 part with 3 points
        ' (52 bytes) passes, but 1 part with 4 points (68 bytes) throws.
        If NoOfParts < 0 OrElse NoOfPoints < 0 OrElse ContentLength < 0 _
            OrElse lngContentBytes > ShapeFile.Length - RecordOffset - 4L _
            OrElse (4L * NoOfParts) + (16L * NoOfPoints) > lngContentBytes Then
            ' Both streams are closed before throwing, because ReadShapeRecordHeader only closes
            ' them at the end of a normal read.
            Call CloseStream(ShapeFile, False)
            Call CloseStream(IndexFile, False)
            Throw New InvalidDataException("The part or point count of the shape record does not fit its content length.")
        End If
    End Sub


    Private Sub ReadShapeRecordHeader(ByVal RecordNumber As Integer)
        '********************************************************************************************************
        'This private subroutine reads a single shape record header into mvarShapeXMin, mvarShapeXMax, mvarShapeYMin
        'mvarShapeYMax, mvarShapeZMin, mvarShapeZmax, mvarSHapeMMin and mvarShapeMMax (if available)
        '
        'The extended version also reads in the number of parts and number of points in the shape
        '
        'It takes as a parameter the Record Number to read, identical to it's position in the index file
        '*********************************************************************************************************
        Dim intLoop As Integer
        Dim intOffset As Integer
        Dim intConLen As Integer
        'Always four bytes for an integer
        Dim IntBytes(3) As Byte
        Dim DblBytes(7) As Byte
        Dim PntOffset As Integer
        Dim nrmParts As Integer
        'Open up both the files .....
        Call OpenStream(mvarShapeFile, ShapeFile, False)
        Call OpenStream(mvarShapeIndex, IndexFile, False)
        ' Null and point records never change these, so they report one part and one point.
        nrmParts = 1
        intLoop = 1
        'Always one default part.

        If RecordNumber > 1 Then
            'This is pretty straight forward, read in the Content Length from the index file and use that to...
            'scroll down the Shape File to find the relevant data
            intOffset = 100 + (RecordNumber - 1) * 8
            ' Index entries are 8 bytes each after the 100-byte index header, so record 3 starts
            ' at byte 116.
            IndexFile.Seek(intOffset, SeekOrigin.Begin)
            IndexFile.Read(IntBytes, 0, 4)
            Array.Reverse(IntBytes)
            ' The index entry holds the record offset big-endian and in 16-bit words, so it is
            ' reversed, doubled to bytes and moved 4 bytes past the record number. A stored 60
            ' gives byte 120 and PntOffset 124. Record 1 instead uses 104 directly, which is the
            ' 100-byte file header plus its record number.
            PntOffset = BitConverter.ToInt32(IntBytes, 0) * 2 + 4
        Else
            'Unfortunately, I can't find this advertised anywhere, but when the recordnumber is 1, the 2 bytes are
            'not used. Work out getting the file pointer to the header at byte 104
            PntOffset = 104
        End If

        'And position the file pointer to just past the recnumber and read it
        ShapeFile.Seek(PntOffset, SeekOrigin.Begin)
        ' The content length is big-endian and counts 16-bit words, not bytes.
        ShapeFile.Read(IntBytes, 0, 4)
        'Reverse the bytes ....
        Array.Reverse(IntBytes)
        'This value, times two, but excluding the 8 bytes from the header, gives the next offset
        intConLen = BitConverter.ToInt32(IntBytes, 0)
        ' Content byte c lies at PntOffset + 4 + c, so the seeks below add 4 to each content
        ' offset, and the tests for M compare intConLen * 2 bytes with the offset of the M range.
        'Now to read in the Shape Type (If it isn't a Null Shape)
        ShapeFile.Read(IntBytes, 0, 4)
        ' The shape type is stored little-endian, so unlike the record offset and content length
        ' it is not reversed.
        mvarRecordShapeType = BitConverter.ToInt32(IntBytes, 0)
        ' Every field is reset so nothing from a previously read record carries over. M, area,
        ' centroid and perimeter start as DBNull, while Z starts at 0.
        mvarShapeZMin = 0
        mvarShapeZMax = 0
        mvarShapeMMin = DBNull.Value
        mvarShapeMMax = DBNull.Value
        mvarShapeArea = DBNull.Value
        mvarCentroidX = DBNull.Value
        mvarCentroidY = DBNull.Value
        mvarPerimeter = DBNull.Value
        Dim BaseBytes(31) As Byte
        'This is valid for all shape types except Null, point and multipoint shapes - it's the base 4 double boundary box.
        With mvarVertices
            Select Case mvarRecordShapeType
                Case eShapeType.shpNull
                    mvarShapeXMin = 0
                    mvarShapeYMin = 0
                    mvarShapeXMax = 0
                    mvarShapeYMax = 0
                Case eShapeType.shpPoint, eShapeType.shpPointZ, eShapeType.shpPointM
                    ShapeFile.Read(BaseBytes, 0, 32)
                    mvarShapeXMin = BitConverter.ToDouble(BaseBytes, 0)
                    'zero is xmin ...
                    mvarShapeYMin = BitConverter.ToDouble(BaseBytes, 8)
                    ' A point's bounding box collapses to the point itself.
                    mvarShapeXMax = mvarShapeXMin
                    mvarShapeYMax = mvarShapeYMin
                    .xMin = mvarShapeXMin
                    .xMax = mvarShapeXMin
                    .yMin = mvarShapeYMin
                    .yMax = mvarShapeYMin
                    Select Case mvarRecordShapeType
                        Case eShapeType.shpPointZ
                            mvarShapeZMin = BitConverter.ToDouble(BaseBytes, 16)
                            mvarShapeMMin = BitConverter.ToDouble(BaseBytes, 24)
                            mvarShapeZMax = mvarShapeZMin
                            mvarShapeMMax = mvarShapeMMin
                            .mMin = mvarShapeMMin
                            .mMax = mvarShapeMMin
                            .zMin = mvarShapeZMin
                            .zMax = mvarShapeZMin
                        Case eShapeType.shpPointM
                            mvarShapeMMin = BitConverter.ToDouble(BaseBytes, 16)
                            mvarShapeMMax = mvarShapeMMin
                            .mMin = mvarShapeMMin
                            .mMax = mvarShapeMMin
                    End Select
                Case Else
                    'Grab the base boundary box 4 doubles
                    ShapeFile.Read(BaseBytes, 0, 32)
                    'zero is xmin ...
                    mvarShapeXMin = BitConverter.ToDouble(BaseBytes, 0)
                    mvarShapeYMin = BitConverter.ToDouble(BaseBytes, 8)
                    mvarShapeXMax = BitConverter.ToDouble(BaseBytes, 16)
                    mvarShapeYMax = BitConverter.ToDouble(BaseBytes, 24)
                    .xMin = mvarShapeXMin
                    .xMax = mvarShapeXMax
                    .yMin = mvarShapeYMin
                    .yMax = mvarShapeYMax
                    'Grab the number of points
                    ShapeFile.Read(IntBytes, 0, 4)
                    ' For polyline, polygon and multipatch records this first integer is the part
                    ' count and is moved into nrmParts below; for multipoints it is the point
                    ' count. It is bounded before any offset is built from it.
                    intLoop = BitConverter.ToInt32(IntBytes, 0)
                    Call CheckRecordCounts(0, intLoop, intConLen, PntOffset)
                    Select Case mvarRecordShapeType
                        Case eShapeType.shpPolyLine, eShapeType.shpPolygon
                            'grab the number of parts
                            nrmParts = intLoop
                            ShapeFile.Read(IntBytes, 0, 4)
                            intLoop = BitConverter.ToInt32(IntBytes, 0)
                            Call CheckRecordCounts(nrmParts, intLoop, intConLen, PntOffset)
                        Case eShapeType.shpMultiPointM
                            'Extract the 2 M values .... get the file seek to the right place
                            If intConLen * 2 > (40 + (intLoop * 16)) Then
                                ShapeFile.Seek(PntOffset + 44 + (intLoop * 16), SeekOrigin.Begin)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMin = BitConverter.ToDouble(DblBytes, 0)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMax = BitConverter.ToDouble(DblBytes, 0)
                                .mMin = mvarShapeMMin
                                .mMax = mvarShapeMMax
                            End If
                        Case eShapeType.shpPolyLineM, eShapeType.shpPolygonM
                            'grab the number of parts
                            nrmParts = intLoop
                            ShapeFile.Read(IntBytes, 0, 4)
                            intLoop = BitConverter.ToInt32(IntBytes, 0)
                            Call CheckRecordCounts(nrmParts, intLoop, intConLen, PntOffset)
                            'Extract the 2 M values
                            If intConLen * 2 > (44 + (4 * nrmParts) + (intLoop * 16)) Then
                                ShapeFile.Seek(PntOffset + 48 + (4 * nrmParts) + (intLoop * 16), _
                                SeekOrigin.Begin)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMin = BitConverter.ToDouble(DblBytes, 0)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMax = BitConverter.ToDouble(DblBytes, 0)
                                .mMin = mvarShapeMMin
                                .mMax = mvarShapeMMax
                            End If
                        Case eShapeType.shpMultiPointZ
                            'Jump straight to the mZmin & Zmax values.....
                            ShapeFile.Seek(PntOffset + 40, SeekOrigin.Begin)
                            ShapeFile.Read(IntBytes, 0, 4)
                            intLoop = BitConverter.ToInt32(IntBytes, 0)
                            Call CheckRecordCounts(0, intLoop, intConLen, PntOffset)
                            'Read the latest double into mvarShapeZMin
                            ShapeFile.Seek(PntOffset + 44 + (16 * intLoop), SeekOrigin.Begin)
                            ShapeFile.Read(DblBytes, 0, 8)
                            mvarShapeZMin = BitConverter.ToDouble(DblBytes, 0)
                            ShapeFile.Read(DblBytes, 0, 8)
                            mvarShapeZMax = BitConverter.ToDouble(DblBytes, 0)
                            .zMin = mvarShapeZMin
                            .zMax = mvarShapeZMax
                            'There must also be an M value ...
                            If intConLen * 2 > (56 + 24 * intLoop) Then
                                'Grab the next 2 doubles for the M
                                ShapeFile.Seek(PntOffset + 60 + (24 * intLoop), SeekOrigin.Begin)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMin = BitConverter.ToDouble(DblBytes, 0)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMax = BitConverter.ToDouble(DblBytes, 0)
                                .mMin = mvarShapeMMin
                                .mMax = mvarShapeMMax
                            End If
                        Case eShapeType.shpPolyLineZ, eShapeType.shpPolygonZ
                            'grab the number of parts
                            nrmParts = intLoop
                            ShapeFile.Read(IntBytes, 0, 4)
                            intLoop = BitConverter.ToInt32(IntBytes, 0)
                            Call CheckRecordCounts(nrmParts, intLoop, intConLen, PntOffset)
                            'Jump straight to the mZmin & Zmax values.....
                            ShapeFile.Seek(PntOffset + 48 + (4 * nrmParts) + (16 * intLoop), SeekOrigin.Begin)
                            ShapeFile.Read(DblBytes, 0, 8)
                            mvarShapeZMin = BitConverter.ToDouble(DblBytes, 0)
                            ShapeFile.Read(DblBytes, 0, 8)
                            mvarShapeZMax = BitConverter.ToDouble(DblBytes, 0)
                            .zMin = mvarShapeZMin
                            .zMax = mvarShapeZMax
                            'There must also be an M value ...
                            If intConLen * 2 > (60 + (24 * intLoop) + (4 * nrmParts)) Then
                                'Grab the next 2 doubles for the M
                                ShapeFile.Seek(PntOffset + 64 + (24 * intLoop) + (4 * nrmParts), SeekOrigin.Begin)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMin = BitConverter.ToDouble(DblBytes, 0)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMax = BitConverter.ToDouble(DblBytes, 0)
                                .mMin = mvarShapeMMin
                                .mMax = mvarShapeMMax
                            End If
                        Case eShapeType.shpMultiPatch
                            nrmParts = intLoop
                            ShapeFile.Read(IntBytes, 0, 4)
                            intLoop = BitConverter.ToInt32(IntBytes, 0)
                            Call CheckRecordCounts(nrmParts, intLoop, intConLen, PntOffset)
                            'Jump straight to the mZmin & Zmax values.....
                            ShapeFile.Seek(PntOffset + 48 + (8 * nrmParts) + (16 * intLoop), SeekOrigin.Begin)
                            ShapeFile.Read(DblBytes, 0, 8)
                            mvarShapeZMin = BitConverter.ToDouble(DblBytes, 0)
                            ShapeFile.Read(DblBytes, 0, 8)
                            mvarShapeZMax = BitConverter.ToDouble(DblBytes, 0)
                            .zMin = mvarShapeZMin
                            .zMax = mvarShapeZMax
                            'There must also be an M value ...
                            If intConLen * 2 > (60 + (24 * intLoop) + (8 * nrmParts)) Then
                                'Grab the next 2 doubles for the M
                                ShapeFile.Seek(PntOffset + 64 + (24 * intLoop) + (8 * nrmParts), SeekOrigin.Begin)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMin = BitConverter.ToDouble(DblBytes, 0)
                                ShapeFile.Read(DblBytes, 0, 8)
                                mvarShapeMMax = BitConverter.ToDouble(DblBytes, 0)
                                .mMin = mvarShapeMMin
                                .mMax = mvarShapeMMax
                            End If
                    End Select

            End Select

        End With
        ' Streams are closed here on the normal path; the no-data checks below use only values
        ' already read.
        Call CloseStream(ShapeFile, False)
        Call CloseStream(IndexFile, False)
        ' In the shapefile format any M below -10^38 means no data, so it becomes DBNull on both
        ' the shape and its vertices.
        If Not IsDBNull(mvarShapeMMin) Then
            If mvarShapeMMin < -10 ^ 38 Then
                mvarShapeMMin = DBNull.Value
                mvarVertices.mMin = DBNull.Value
            End If
        End If
        If Not IsDBNull(mvarShapeMMax) Then
            If mvarShapeMMax < -10 ^ 38 Then
                mvarShapeMMax = DBNull.Value
                mvarVertices.mMax = DBNull.Value
            End If
        End If
        mvarVertices.NoOfPoints = intLoop
        ' A record that declares zero parts still gets one part on the vertex collection.
        If nrmParts > 0 Then
            mvarVertices.NoOfParts = nrmParts
        Else
            mvarVertices.NoOfParts = 1
        End If

    End Sub
End Class
