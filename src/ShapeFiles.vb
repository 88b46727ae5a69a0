Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Array

Partial Public Class ShapeFiles
    Implements IDisposable

    Private mvarShapeFields As ShapeFields
    Private mvarEditMode As Short
    Private mvarShapeFile As String
    Private mvarShapeIndex As String
    Private mvarShapeDBF As String

    '
    '   Class Scope Variables
    '
    Private ShapeFile As FileStream
    Private IndexFile As FileStream
    Private DataFile As FileStream
    Private mvarShapeCount As Integer
    Private mvarFieldCount As Short
    Private mvarMemoFound As Boolean
    Private mvarStartEmpty As Boolean


    Private mvarLanguage As eLanguage
    Private dbfHeaderLength As Short
    Private dbfRecordlength As Short
    
    ''' <summary>
    ''' Starts a new attribute table by copying another table's header and field definitions, with
    ''' its record count set to zero.
    ''' </summary>
    Public Sub CreateFieldDefsFrom(ByVal ShapeFileName As String)
        'Used to initiate a new shape file defintion from a dbf
        'Added to resolve issues with Join functions
        Dim SourceFile As String
        Dim dbfHeader(0 To 32 - 1) As Byte

        ' Swaps the last three characters of the name, so "roads.shp" becomes "roads.dbf". This
        ' assumes a three-letter extension.
        SourceFile = Left(ShapeFileName, Len(ShapeFileName) - 3) & "dbf"
        If Dir(SourceFile) <> vbNullString Then
            'Read Source DBF
            Dim ExisingDbase As FileStream
            ExisingDbase = File.Open(SourceFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            ExisingDbase.Read(dbfHeader, 0, 32)
            ' Bytes 8-9 of a dBase header hold the full header length, little-endian.
            dbfHeaderLength = BitConverter.ToInt16(dbfHeader, 8)
            ' Rewinds so the whole header, field descriptors included, is read from byte 0.
            ExisingDbase.Seek(0, SeekOrigin.Begin)

            Dim FLD(0 To dbfHeaderLength - 1) As Byte
            ExisingDbase.Read(FLD, 0, dbfHeaderLength)
            ExisingDbase.Close()
            ExisingDbase.Dispose()

            ' Bytes 4-7 are the record count. The copy starts with no records.
            FLD(4) = 0
            FLD(5) = 0
            FLD(6) = 0
            FLD(7) = 0

            ' The copy is written before ReadDBFHeader, so the header is read back from the new
            ' file.
            OpenStream(mvarShapeDBF, DataFile, True)
            DataFile.Write(FLD, 0, dbfHeaderLength)
            CloseStream(DataFile, False)

            ReadDBFHeader()
            AddNullShape()
            mvarShapeCount = 0
        Else
            Err.Raise(-2147219494, , "The Database file for " & ShapeFileName & " is missing ")
        End If

    End Sub


    ''' <summary>
    ''' Builds the dBase header from mvarShapeFields, then writes the first length values to the
    ''' geometry and index files.
    ''' </summary>
    Public Sub AppendFieldDefs()
        'Writes the Field Definitions for The Shape File as specified 

        Dim i As Short
        Dim F As ShapeField
        Dim L() As Byte = New Byte(0 To 1) {}
        Dim P As Short
        Dim FNAME As Byte()
        Dim FLD As Byte()
        Dim TMP As Byte()


        ReDim TMP(0 To 3)

        OpenStream(mvarShapeFile, ShapeFile, False)
        OpenStream(mvarShapeIndex, IndexFile, False)
        OpenStream(mvarShapeDBF, DataFile, True)


        If mvarEditMode <> 1 Then
            Err.Raise(-2147219488, , "Invalid Operation:  Field Definitions can only be applied in a new Shape File")
            Exit Sub
        End If

        mvarFieldCount = mvarShapeFields.Count
        ' Each field takes a 32-byte descriptor after the 32-byte main header, plus one terminator
        ' byte. For example, 3 fields give 129 bytes.
        dbfHeaderLength = ((mvarFieldCount + 1) * 32) + 1
        ' The first byte of each record is the deletion flag.
        dbfRecordlength = 1

        For i = 1 To mvarFieldCount
            dbfRecordlength = dbfRecordlength + mvarShapeFields.Item(i).FieldSize
        Next

        ReDim FLD(0 To dbfHeaderLength)
        FLD(0) = 3
        ' This byte stores years since 1900, for example 124 for 2024.
        FLD(1) = Year(Now) - 1900  'We are setting this byte to EDIT date Year
        FLD(2) = Month(Now)  'We are setting this byte to EDIT date Month
        FLD(3) = Microsoft.VisualBasic.DateAndTime.Day(Now)  'We are setting this byte to EDIT date Day

        Buffer.BlockCopy(BitConverter.GetBytes(dbfHeaderLength), 0, FLD, 8, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(dbfRecordlength), 0, FLD, 10, 2)

        FLD(29) = mvarLanguage

        ' Descriptors start at byte 32. The name goes at p+1, the type at p+12, the size at p+17
        ' and the decimals at p+18.
        p = 31

        For i = 1 To mvarFieldCount
            F = mvarShapeFields.Item(i)
            ReDim FNAME(0 To 15)
            FNAME = StrToByteArray(F.FieldName)

            If FNAME.Length < 12 Then
                Buffer.BlockCopy(FNAME, 0, FLD, p + 1, FNAME.Length)
            Else
                Buffer.BlockCopy(FNAME, 0, FLD, p + 1, 11)
                Buffer.BlockCopy(FNAME, 11, FLD, p + 12, Math.Min(4, FNAME.Length - 11))
            End If

            Select Case F.FieldType
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.sfBoolean
                    FLD(p + 12) = Asc("L")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCDate
                    FLD(p + 12) = Asc("N")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCInteger
                    FLD(p + 12) = Asc("N")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCNumber
                    FLD(p + 12) = Asc("N")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCUnique
                    FLD(p + 12) = Asc("N")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCIntAutoIncr
                    FLD(p + 12) = Asc("N")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCDoubleFloat
                    FLD(p + 12) = Asc("F")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCChar
                    FLD(p + 12) = Asc("C")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCDateTime
                    FLD(p + 12) = Asc("D")
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCMemoChar
                    FLD(p + 12) = Asc("M")
                    mvarMemoFound = True
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFCByteArray   'this is a string in compatible dbf values
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.sfGroup       'Do Not write these fields
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFUSN
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFVersion
                Case ArcShapeFileDLL.ShapeFields.eSFFieldType.SFLast      'Not used
            End Select

            FLD(p + 17) = F.FieldSize
            FLD(p + 18) = F.FieldDecimal
            p = p + 32
            ' The status is cleared on each field once it has been written.
            F.Status = Nothing
            F = Nothing
        Next i

        ' 13 (0x0D) ends the field descriptor list.
        FLD(dbfHeaderLength - 1) = 13

        DataFile.Seek(0, SeekOrigin.Begin)
        DataFile.Write(FLD, 0, dbfHeaderLength)

        If mvarStartEmpty = False Then
            ' 50 words is byte 100, where the first shape record starts.
            IndexFile.Seek(100, SeekOrigin.Begin)
            TMP = BitConverter.GetBytes(50)
            ' Shape and index headers are big-endian, but BitConverter is little-endian here, so
            ' the bytes are reversed.
            Array.Reverse(TMP)
            IndexFile.Write(TMP, 0, 4)
            ReDim L(0 To 12 - 1)

            ' A content length of 2 words (4 bytes) holds only the shape type.
            TMP = BitConverter.GetBytes(2)
            Array.Reverse(TMP)
            IndexFile.Write(TMP, 0, 4)
            Buffer.BlockCopy(TMP, 0, L, 4, 4)
            TMP = BitConverter.GetBytes(1)
            Array.Reverse(TMP)
            Buffer.BlockCopy(TMP, 0, L, 0, 4)
            ' Shape type 0 is a null shape and is stored little-endian.
            TMP = BitConverter.GetBytes(eShapeType.shpNull)
            Buffer.BlockCopy(TMP, 0, L, 8, 4)

            ShapeFile.Seek(100, SeekOrigin.Begin)
            ShapeFile.Write(L, 0, 12)

            ' The file length at byte 24 is counted in 16-bit words: 56 words is 112 bytes, which
            ' is the 100-byte header plus 12, and the index's 54 words add its 8-byte entry.
            TMP = BitConverter.GetBytes(56)
            Array.Reverse(TMP)
            ShapeFile.Seek(24, SeekOrigin.Begin)
            IndexFile.Seek(24, SeekOrigin.Begin)
            ShapeFile.Write(TMP, 0, 4)
            IndexFile.Write(BigEndianBytes(54), 0, 4)

        Else
            ' 50 words is 100 bytes, which is just the header.
            TMP = BitConverter.GetBytes(50)
            Array.Reverse(TMP)
            ShapeFile.Seek(24, SeekOrigin.Begin)
            IndexFile.Seek(24, SeekOrigin.Begin)
            ShapeFile.Write(TMP, 0, 4)
            IndexFile.Write(TMP, 0, 4)
        End If

        CloseStream(ShapeFile, False)
        CloseStream(IndexFile, False)
        CloseStream(DataFile, False)
        mvarShapeCount = 0


    End Sub

    Private mvarVerticeData() As Byte
    Private mvarNoOfPoints As Integer
    Private mvarNoOfParts As Integer
    Private mvarReadmode As eReadMode
    Private mvarPartXMin As Double
    Private mvarPartXMax As Double
    Private mvarPartYMin As Double
    Private mvarPartYMax As Double
    Private mvarCurrentRecord As Integer
    Private mvarVerticeChange As Boolean
    Private mvarTestForHole As Boolean
    Private mvardbfDelimiter As String = "."
    Private mvarInternationalData As Boolean
    Private mvarFindSQL As String

    Public Sub New()
        mvarVertices = New Vertices
        mvarParts = New Parts
        mvarShapeFields = New ShapeFields
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseStream(ShapeFile, False)
        CloseStream(IndexFile, False)
        CloseStream(DataFile, False)
    End Sub

    ''' <summary>
    ''' EditMode 1 starts a new file set of ShapeType, replacing any files of those names, with
    ''' headers only and an empty attribute table. Any other EditMode opens an existing set and
    ''' moves to its first record.
    ''' </summary>
    Public Sub OpenShape(ByVal ShapeFileName As String, Optional ByVal EditMode As Short = 0, Optional ByVal ShapeType As eShapeType = eShapeType.shpNull)
        Dim bytData(3) As Byte

        mvarShapeFile = ShapeFileName
        mvarShapeIndex = Left(ShapeFileName, Len(ShapeFileName) - 3) & "shx"
        mvarShapeDBF = Left(ShapeFileName, Len(ShapeFileName) - 3) & "dbf"
        mvarEditMode = EditMode

        If EditMode = 1 Then
            mvarShapeType = ShapeType
            mvarShapeCount = 0
            File.Create(mvarShapeFile).Close()
            File.Create(mvarShapeIndex).Close()
            File.Create(mvarShapeDBF).Close()
            CalculateMBR()
        Else
            OpenStream(mvarShapeFile, ShapeFile, False)
            ShapeFile.Seek(32, SeekOrigin.Begin)
            ShapeFile.Read(bytData, 0, 4)
            mvarShapeType = BitConverter.ToInt32(bytData, 0)
            CloseStream(ShapeFile, False)
            mvarShapeCount = (FileLen(mvarShapeIndex) - 100) \ 8
            ReadDBFHeader()
            MoveFirst()
        End If
    End Sub

    ''' <summary>
    ''' Opens FileName read/write and shared into Stream, unless Stream is already open. With
    ''' Create a missing file is created; an existing one is opened as it is.
    ''' </summary>
    Private Sub OpenStream(ByVal FileName As String, ByRef Stream As FileStream, ByVal Create As Boolean)
        If Stream Is Nothing Then
            Stream = File.Open(FileName, IIf(Create, FileMode.OpenOrCreate, FileMode.Open), FileAccess.ReadWrite, FileShare.ReadWrite)
        End If
    End Sub

    ''' <summary>
    ''' ToDisk is True when the file is about to be replaced, so it is flushed to disk first.
    ''' </summary>
    Private Sub CloseStream(ByRef Stream As FileStream, ByVal ToDisk As Boolean)
        If Stream Is Nothing Then Exit Sub
        If ToDisk Then Stream.Flush(True)
        Stream.Close()
        Stream = Nothing
    End Sub

    ''' <summary>
    ''' Shape and index headers hold their file code, lengths and offsets big-endian.
    ''' </summary>
    Private Function BigEndianBytes(ByVal Value As Integer) As Byte()
        BigEndianBytes = BitConverter.GetBytes(Value)
        Array.Reverse(BigEndianBytes)
    End Function

    ''' <summary>
    ''' Writes the 100-byte main header with the stream's length, mvarShapeType and the box held
    ''' in mvarShapeXMin to mvarShapeMMax; a missing M range is written as 0.
    ''' </summary>
    Private Sub WriteShapeHeader(ByVal Stream As FileStream)
        Dim Header(99) As Byte
        Dim i As Integer
        Dim Box() As Double = {mvarShapeXMin, mvarShapeYMin, mvarShapeXMax, mvarShapeYMax, mvarShapeZMin, mvarShapeZMax, _
                               IIf(IsNumeric(mvarShapeMMin), mvarShapeMMin, 0), IIf(IsNumeric(mvarShapeMMax), mvarShapeMMax, 0)}

        Buffer.BlockCopy(BigEndianBytes(9994), 0, Header, 0, 4)
        Buffer.BlockCopy(BigEndianBytes(CInt(Math.Max(Stream.Length, 100) \ 2)), 0, Header, 24, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(1000), 0, Header, 28, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(CInt(mvarShapeType)), 0, Header, 32, 4)
        For i = 0 To 7
            Buffer.BlockCopy(BitConverter.GetBytes(Box(i)), 0, Header, 36 + i * 8, 8)
        Next i
        Stream.Seek(0, SeekOrigin.Begin)
        Stream.Write(Header, 0, 100)
    End Sub

    ''' <summary>
    ''' Sets the box of all non-null records, read from their headers, and writes it into the
    ''' shape and index headers. With no such record the box is all zeros.
    ''' </summary>
    Private Sub CalculateMBR()
        Dim Record As Integer
        Dim Found As Boolean
        Dim XMin As Double, YMin As Double, XMax As Double, YMax As Double
        Dim ZMin As Double, ZMax As Double
        Dim MMin As Object = DBNull.Value
        Dim MMax As Object = DBNull.Value

        For Record = 1 To mvarShapeCount
            ReadShapeRecordHeader(Record)
            If mvarRecordShapeType <> eShapeType.shpNull Then
                If Not Found Then
                    XMin = mvarShapeXMin : YMin = mvarShapeYMin : XMax = mvarShapeXMax : YMax = mvarShapeYMax
                    ZMin = mvarShapeZMin : ZMax = mvarShapeZMax
                    Found = True
                End If
                XMin = Math.Min(XMin, mvarShapeXMin) : YMin = Math.Min(YMin, mvarShapeYMin)
                XMax = Math.Max(XMax, mvarShapeXMax) : YMax = Math.Max(YMax, mvarShapeYMax)
                ZMin = Math.Min(ZMin, mvarShapeZMin) : ZMax = Math.Max(ZMax, mvarShapeZMax)
                MMin = Min(MMin, mvarShapeMMin) : MMax = Max(MMax, mvarShapeMMax)
            End If
        Next Record

        mvarShapeXMin = XMin : mvarShapeYMin = YMin : mvarShapeXMax = XMax : mvarShapeYMax = YMax
        mvarShapeZMin = ZMin : mvarShapeZMax = ZMax : mvarShapeMMin = MMin : mvarShapeMMax = MMax

        OpenStream(mvarShapeFile, ShapeFile, False)
        OpenStream(mvarShapeIndex, IndexFile, False)
        WriteShapeHeader(ShapeFile)
        WriteShapeHeader(IndexFile)
        CloseStream(ShapeFile, False)
        CloseStream(IndexFile, False)
    End Sub

    ''' <summary>
    ''' Reads the dBase header: lengths, language byte and the field descriptors up to the 0x0D
    ''' that ends them.
    ''' </summary>
    Private Sub ReadDBFHeader()
        Dim dbfHeader(31) As Byte
        Dim Descriptor(31) As Byte
        Dim FieldType As ShapeFields.eSFFieldType

        mvarShapeFields = New ShapeFields
        OpenStream(mvarShapeDBF, DataFile, False)
        DataFile.Seek(0, SeekOrigin.Begin)
        DataFile.Read(dbfHeader, 0, 32)
        dbfHeaderLength = BitConverter.ToInt16(dbfHeader, 8)
        dbfRecordlength = BitConverter.ToInt16(dbfHeader, 10)
        mvarLanguage = dbfHeader(29)

        Do While DataFile.Position + 32 <= dbfHeaderLength
            DataFile.Read(Descriptor, 0, 32)
            If Descriptor(0) = 13 Then Exit Do
            Select Case Chr(Descriptor(11))
                Case "C" : FieldType = ShapeFields.eSFFieldType.SFCChar
                Case "N" : FieldType = ShapeFields.eSFFieldType.SFCNumber
                Case "F" : FieldType = ShapeFields.eSFFieldType.SFCDoubleFloat
                Case "L" : FieldType = ShapeFields.eSFFieldType.sfBoolean
                Case "D" : FieldType = ShapeFields.eSFFieldType.SFCDateTime
                Case "M" : FieldType = ShapeFields.eSFFieldType.SFCMemoChar
            End Select
            mvarShapeFields.Add(Encoding.GetEncoding(28591).GetString(Descriptor, 0, 11).Split(Chr(0))(0), FieldType, Descriptor(16), Descriptor(17))
        Loop
        mvarFieldCount = mvarShapeFields.Count
        CloseStream(DataFile, False)
    End Sub

    ''' <summary>
    ''' Appends a null shape record and its index entry, and updates both file lengths.
    ''' </summary>
    Private Sub AddNullShape()
        OpenStream(mvarShapeFile, ShapeFile, False)
        OpenStream(mvarShapeIndex, IndexFile, False)
        mvarShapeCount = mvarShapeCount + 1

        IndexFile.Seek(0, SeekOrigin.End)
        IndexFile.Write(BigEndianBytes(CInt(ShapeFile.Length \ 2)), 0, 4)
        IndexFile.Write(BigEndianBytes(2), 0, 4)
        ShapeFile.Seek(0, SeekOrigin.End)
        ShapeFile.Write(BigEndianBytes(mvarShapeCount), 0, 4)
        ShapeFile.Write(BigEndianBytes(2), 0, 4)
        ShapeFile.Write(BitConverter.GetBytes(eShapeType.shpNull), 0, 4)

        ShapeFile.Seek(24, SeekOrigin.Begin)
        ShapeFile.Write(BigEndianBytes(CInt(ShapeFile.Length \ 2)), 0, 4)
        IndexFile.Seek(24, SeekOrigin.Begin)
        IndexFile.Write(BigEndianBytes(CInt(IndexFile.Length \ 2)), 0, 4)
        CloseStream(ShapeFile, False)
        CloseStream(IndexFile, False)
    End Sub

    ''' <summary>
    ''' Moves to the first record whose attributes pass the condition; NoMatch tells when none
    ''' does.
    ''' </summary>
    Public Sub FindFirst(ByVal SQL As String)
        mvarFindSQL = SQL
        mvarFindXY = False
        FindbySQL(1)
    End Sub

    ''' <summary>
    ''' Goes on from the record after the current one with the last FindbyXY or FindFirst.
    ''' </summary>
    Public Sub FindNext()
        If mvarFindXY Then
            FindbyCoord(mvarFindX, mvarFindY, mvarCurrentRecord + 1)
        Else
            FindbySQL(mvarCurrentRecord + 1)
        End If
    End Sub

    ''' <summary>
    ''' Tests each record's row, the text after its deletion flag, against mvarFindSQL.
    ''' </summary>
    Private Sub FindbySQL(ByVal StartRecord As Integer)
        Dim Record As Integer
        Dim Row(dbfRecordlength - 1) As Byte

        OpenStream(mvarShapeDBF, DataFile, False)
        For Record = StartRecord To mvarShapeCount
            DataFile.Seek(dbfHeaderLength + (Record - 1) * dbfRecordlength, SeekOrigin.Begin)
            DataFile.Read(Row, 0, dbfRecordlength)
            If ResolveSQLFromText(mvarFindSQL, Encoding.GetEncoding(28591).GetString(Row, 1, dbfRecordlength - 1)) Then Exit For
        Next Record
        CloseStream(DataFile, False)

        mvarNoMatch = Record > mvarShapeCount
        If Not mvarNoMatch Then MoveTo(Record)
    End Sub

    Public Sub MoveTo(ByVal Record As Integer)
        mvarVertices.Clear()
        mvarParts.Clear()
        mvarCurrentRecord = Record
        ReadShapeRecord(Record)
    End Sub

    Public Sub MoveFirst()
        MoveTo(1)
    End Sub

    ''' <summary>
    ''' Single-byte text, as dBase names are.
    ''' </summary>
    Private Function StrToByteArray(ByVal Text As String) As Byte()
        StrToByteArray = Encoding.GetEncoding(28591).GetBytes(Text)
    End Function

    ''' <summary>
    ''' True when (X, Y) lies on the segment from (X1, Y1) to (X2, Y2).
    ''' </summary>
    Private Function IsPointOnLine(ByVal X As Double, ByVal Y As Double, ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Boolean
        If (X - X1) * (Y2 - Y1) <> (Y - Y1) * (X2 - X1) Then Return False
        IsPointOnLine = X >= Math.Min(X1, X2) AndAlso X <= Math.Max(X1, X2) AndAlso Y >= Math.Min(Y1, Y2) AndAlso Y <= Math.Max(Y1, Y2)
    End Function

    ''' <summary>
    ''' The angle of the segment in radians, from the X axis.
    ''' </summary>
    Private Function GetVerticeAngle(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Double
        GetVerticeAngle = Math.Atan2(Y2 - Y1, X2 - X1)
    End Function

    Public ReadOnly Property ShapeFields() As ShapeFields
        Get
            ShapeFields = mvarShapeFields
        End Get
    End Property

    Public ReadOnly Property Vertices() As Vertices
        Get
            Vertices = mvarVertices
        End Get
    End Property

    Public ReadOnly Property Parts() As Parts
        Get
            Parts = mvarParts
        End Get
    End Property

    Public ReadOnly Property RecordCount() As Integer
        Get
            RecordCount = mvarShapeCount
        End Get
    End Property

    Public ReadOnly Property CurrentRecord() As Integer
        Get
            CurrentRecord = mvarCurrentRecord
        End Get
    End Property

    Public ReadOnly Property NoMatch() As Boolean
        Get
            NoMatch = mvarNoMatch
        End Get
    End Property

    Public ReadOnly Property ShapeArea() As Object
        Get
            ShapeArea = mvarShapeArea
        End Get
    End Property

    Public ReadOnly Property CentroidX() As Object
        Get
            CentroidX = mvarCentroidX
        End Get
    End Property

    Public ReadOnly Property CentroidY() As Object
        Get
            CentroidY = mvarCentroidY
        End Get
    End Property

    Public ReadOnly Property Perimeter() As Object
        Get
            Perimeter = mvarPerimeter
        End Get
    End Property

    ''' <summary>
    ''' When True, AppendFieldDefs writes no leading null record.
    ''' </summary>
    Public Property StartEmpty() As Boolean
        Get
            StartEmpty = mvarStartEmpty
        End Get
        Set(ByVal Value As Boolean)
            mvarStartEmpty = Value
        End Set
    End Property
End Class
