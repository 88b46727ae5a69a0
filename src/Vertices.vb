''' <summary>
''' The vertices of the current shape, 1-based, with the shape's counts and ranges.
''' </summary>
Public Class Vertices
    Implements IEnumerable

    ''' <summary>
    ''' The only member has the value 0, so a new Vertice's PartType defaults to shpTriangleStrip
    ''' until AddVertice or the setter assigns it.
    ''' </summary>
    Public Enum crpPartType
        shpTriangleStrip = 0
    End Enum

    ''' <summary>
    ''' This list is 0-based, while Item is 1-based, so Item translates every index by one.
    ''' </summary>
    Private mCol As New List(Of Vertice)
    ''' <summary>
    ''' The counts and ranges below are stored only as the caller sets them: AddVertice and Clear
    ''' leave them unchanged, so they can differ from Count and from the actual coordinates.
    ''' </summary>
    Private mvarNoOfPoints As Integer
    Private mvarNoOfParts As Integer
    Private mvarXMin As Double
    Private mvarXMax As Double
    Private mvarYMin As Double
    Private mvarYMax As Double
    Private mvarZMin As Double
    Private mvarZMax As Double
    ''' <summary>
    ''' mMin and mMax start as DBNull.Value instead of 0, so "no measures" stays distinguishable
    ''' from a real measure of 0; callers must test for DBNull before converting to Double.
    ''' </summary>
    Private mvarMMin As Object = DBNull.Value
    Private mvarMMax As Object = DBNull.Value
    Private mvarReadMode As eReadMode

    ''' <summary>
    ''' The seventh argument, which every caller passes, is not used.
    ''' </summary>
    Public Function AddVertice(ByVal X As Double, ByVal Y As Double, ByVal PartNo As Integer, ByVal Measure As Double, ByVal Z As Double, ByVal PartType As crpPartType, ByVal Reserved As Object) As Vertice
        ' Each argument is copied onto a fresh Vertice; the same instance is stored and returned,
        ' so later edits through the returned object show up in the collection.
        Dim NewVertice As New Vertice
        With NewVertice
            .X_Cord = X
            .Y_Cord = Y
            .PartNo = PartNo
            .Measure = Measure
            .Z_Cord = Z
            .PartType = PartType
        End With
        ' The new vertex is appended, so right after this call Item(Count) returns it.
        mCol.Add(NewVertice)
        AddVertice = NewVertice
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Vertice
        Get
            ' Item(1) maps to mCol(0); an Index of 0, a negative Index or one above Count makes
            ' List throw ArgumentOutOfRangeException.
            Item = mCol(Index - 1)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>
    ''' Only the vertex list is emptied; NoOfPoints, NoOfParts, the ranges, ReadMode and mMin/mMax
    ''' keep their values.
    ''' </summary>
    Public Sub Clear()
        mCol.Clear()
    End Sub

    ''' <summary>
    ''' Enumeration yields vertices in insertion order through the List enumerator, so calling
    ''' AddVertice or Clear inside a For Each loop makes the next step throw
    ''' InvalidOperationException.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        GetEnumerator = mCol.GetEnumerator
    End Function

    ''' <summary>
    ''' This value is not tied to Count; for example, after three AddVertice calls it still reads 0
    ''' unless it was set.
    ''' </summary>
    Public Property NoOfPoints() As Integer
        Get
            NoOfPoints = mvarNoOfPoints
        End Get
        Set(ByVal Value As Integer)
            mvarNoOfPoints = Value
        End Set
    End Property

    Public Property NoOfParts() As Integer
        Get
            NoOfParts = mvarNoOfParts
        End Get
        Set(ByVal Value As Integer)
            mvarNoOfParts = Value
        End Set
    End Property

    Public Property xMin() As Double
        Get
            xMin = mvarXMin
        End Get
        Set(ByVal Value As Double)
            mvarXMin = Value
        End Set
    End Property

    Public Property xMax() As Double
        Get
            xMax = mvarXMax
        End Get
        Set(ByVal Value As Double)
            mvarXMax = Value
        End Set
    End Property

    Public Property yMin() As Double
        Get
            yMin = mvarYMin
        End Get
        Set(ByVal Value As Double)
            mvarYMin = Value
        End Set
    End Property

    Public Property yMax() As Double
        Get
            yMax = mvarYMax
        End Get
        Set(ByVal Value As Double)
            mvarYMax = Value
        End Set
    End Property

    Public Property zMin() As Double
        Get
            zMin = mvarZMin
        End Get
        Set(ByVal Value As Double)
            mvarZMin = Value
        End Set
    End Property

    Public Property zMax() As Double
        Get
            zMax = mvarZMax
        End Get
        Set(ByVal Value As Double)
            mvarZMax = Value
        End Set
    End Property

    ''' <summary>
    ''' DBNull when the shape has no measures.
    ''' </summary>
    Public Property mMin() As Object
        Get
            mMin = mvarMMin
        End Get
        Set(ByVal Value As Object)
            mvarMMin = Value
        End Set
    End Property

    ''' <summary>
    ''' Like mMin, this property holds DBNull.Value until it is set.
    ''' </summary>
    Public Property mMax() As Object
        Get
            mMax = mvarMMax
        End Get
        Set(ByVal Value As Object)
            mvarMMax = Value
        End Set
    End Property

    Public Property ReadMode() As eReadMode
        Get
            ReadMode = mvarReadMode
        End Get
        Set(ByVal Value As eReadMode)
            mvarReadMode = Value
        End Set
    End Property
End Class

''' <summary>
''' A Vertice holds one point's values with no checks; all numeric fields start at 0.
''' </summary>
Public Class Vertice
    Private mvarX As Double
    Private mvarY As Double
    Private mvarZ As Double
    Private mvarMeasure As Double
    Private mvarPartNo As Integer
    Private mvarPartType As Vertices.crpPartType

    Public Property X_Cord() As Double
        Get
            X_Cord = mvarX
        End Get
        Set(ByVal Value As Double)
            mvarX = Value
        End Set
    End Property

    Public Property Y_Cord() As Double
        Get
            Y_Cord = mvarY
        End Get
        Set(ByVal Value As Double)
            mvarY = Value
        End Set
    End Property

    Public Property Z_Cord() As Double
        Get
            Z_Cord = mvarZ
        End Get
        Set(ByVal Value As Double)
            mvarZ = Value
        End Set
    End Property

    Public Property Measure() As Double
        Get
            Measure = mvarMeasure
        End Get
        Set(ByVal Value As Double)
            mvarMeasure = Value
        End Set
    End Property

    ''' <summary>
    ''' PartNo is not checked against the owning collection's NoOfParts, so any Integer is accepted.
    ''' </summary>
    Public Property PartNo() As Integer
        Get
            PartNo = mvarPartNo
        End Get
        Set(ByVal Value As Integer)
            mvarPartNo = Value
        End Set
    End Property

    Public Property PartType() As Vertices.crpPartType
        Get
            PartType = mvarPartType
        End Get
        Set(ByVal Value As Vertices.crpPartType)
            mvarPartType = Value
        End Set
    End Property
End Class
