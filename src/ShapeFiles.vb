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
        Dim x As Short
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
                Buffer.BlockCopy(FNAME, 11, FLD, p + 12, 4)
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
        DataFile.Write(FLD, 0, CInt(dbfHeaderLength))

        If mvarStartEmpty = False Then
            ' x + 4 = 50 words is byte 100, where the first shape record starts.
            x = 46
            IndexFile.Seek(100, SeekOrigin.Begin)
            TMP = BitConverter.GetBytes(x + 4)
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
            IndexFile.Write(TMP, 0, 4)
            ' Shape type 0 is a null shape and is stored little-endian.
            TMP = BitConverter.GetBytes(0)
            Buffer.BlockCopy(TMP, 0, L, 8, 4)

            ShapeFile.Seek(100, SeekOrigin.Begin)
            ShapeFile.Write(L, 0, 12)

            ' The file length at byte 24 is counted in 16-bit words: 56 words is 112 bytes, which
            ' is the 100-byte header plus 12.
            TMP = BitConverter.GetBytes(56)
            Array.Reverse(TMP)
            ShapeFile.Seek(24, SeekOrigin.Begin)
            IndexFile.Seek(24, SeekOrigin.Begin)
            ShapeFile.Write(TMP, 0, 4)
            IndexFile.Write(TMP, 0, 4)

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
End Class
