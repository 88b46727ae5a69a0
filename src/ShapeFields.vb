''' <summary>
''' The attribute fields of the dBase table, 1-based, found by number or by name.
''' </summary>
Public Class ShapeFields

    ''' <summary>
    ''' The codes are not contiguous: 9 and 11 to 18 have no member, so casting an arbitrary number
    ''' can give an unnamed value.
    ''' </summary>
    Public Enum eSFFieldType
        sfBoolean = 1
        SFCByteArray = 2
        SFCDate = 3
        SFCInteger = 4
        SFCUnique = 5
        SFCIntAutoIncr = 6
        SFCMemoChar = 7
        SFCDateTime = 8
        SFCChar = 10
        SFCNumber = 19
        SFCDoubleFloat = 20
        sfGroup = 21
        SFUSN = 22
        SFVersion = 23
        SFLast = 24
    End Enum

    ''' <summary>
    ''' Zero-based store behind the 1-based Item accessors; fields stay in the order they were
    ''' added.
    ''' </summary>
    Private mCol As New List(Of ShapeField)

    ''' <summary>
    ''' There is no duplicate check: adding a second field with the same name makes the name lookup
    ''' keep returning the earlier one.
    ''' </summary>
    Public Function Add(ByVal FieldName As String, ByVal FieldType As eSFFieldType, ByVal FieldSize As Short, ByVal FieldDecimal As Short) As ShapeField
        Dim NewField As New ShapeField
        With NewField
            .FieldName = FieldName
            .FieldType = FieldType
            .FieldSize = FieldSize
            .FieldDecimal = FieldDecimal
        End With
        mCol.Add(NewField)
        Add = NewField
    End Function

    ''' <summary>
    ''' Index 1 is the first field added; 0 or an index above Count throws from the List.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As ShapeField
        Get
            Item = mCol(Index - 1)
        End Get
    End Property

    ''' <summary>
    ''' The name is matched case-sensitively; an unknown name raises an error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal FieldName As String) As ShapeField
        Get
            ' A linear scan in add order, so the cost grows with the field count and the first
            ' matching name wins.
            For Each Field As ShapeField In mCol
                If Field.FieldName = FieldName Then Return Field
            Next
            Throw New ArgumentException("The field " & FieldName & " does not exist")
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property
End Class

''' <summary>
''' Holds one column's name, type code, size and decimal count, as passed to ShapeFields.Add.
''' </summary>
Public Class ShapeField
    Private mvarFieldName As String
    Private mvarFieldType As ShapeFields.eSFFieldType
    Private mvarFieldSize As Short
    Private mvarFieldDecimal As Short
    ''' <summary>
    ''' Untyped slot with no rule in this code; it starts as Nothing.
    ''' </summary>
    Private mvarStatus As Object

    Public Property FieldName() As String
        Get
            FieldName = mvarFieldName
        End Get
        Set(ByVal Value As String)
            mvarFieldName = Value
        End Set
    End Property

    Public Property FieldType() As ShapeFields.eSFFieldType
        Get
            FieldType = mvarFieldType
        End Get
        Set(ByVal Value As ShapeFields.eSFFieldType)
            mvarFieldType = Value
        End Set
    End Property

    Public Property FieldSize() As Short
        Get
            FieldSize = mvarFieldSize
        End Get
        Set(ByVal Value As Short)
            mvarFieldSize = Value
        End Set
    End Property

    Public Property FieldDecimal() As Short
        Get
            FieldDecimal = mvarFieldDecimal
        End Get
        Set(ByVal Value As Short)
            mvarFieldDecimal = Value
        End Set
    End Property

    Public Property Status() As Object
        Get
            Status = mvarStatus
        End Get
        Set(ByVal Value As Object)
            mvarStatus = Value
        End Set
    End Property
End Class
