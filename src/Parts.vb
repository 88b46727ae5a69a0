''' <summary>
''' The parts of the current shape, 1-based.
''' </summary>
Public Class Parts
    ''' <summary>
    ''' Zero-based backing list; Item maps the public 1-based index onto it.
    ''' </summary>
    Private mCol As New List(Of Part)

    ''' <summary>
    ''' Appends a Part with only Begins set; Ends, bounds and statistics keep their defaults until
    ''' the caller fills them. ReadShapeRecord passes the file's zero-based start index plus one, so
    ''' a part starting at file index 4 gets Begins 5.
    ''' </summary>
    Public Function Add(ByVal Begins As Integer) As Part
        Dim NewPart As New Part
        NewPart.Begins = Begins
        mCol.Add(NewPart)
        Add = NewPart
    End Function

    ''' <summary>
    ''' Index 1 returns the first part; 0 or anything above Count makes the List throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Part
        Get
            Item = mCol(Index - 1)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>
    ''' Removes every part from the list; Part objects already handed out keep their values.
    ''' </summary>
    Public Sub Clear()
        mCol.Clear()
    End Sub
End Class

''' <summary>
''' One part: its first and last vertex numbers, box, perimeter, area, centroid and ranges.
''' MeasureMin and MeasureMax are DBNull when the part has no measures.
''' </summary>
Public Class Part
    ''' <summary>
    ''' Begins and Ends are inclusive 1-based vertex numbers: for a 7-point record with file start
    ''' indexes 0 and 4, ReadShapeRecord sets part 1 to 1..4 and part 2 to 5..7.
    ''' </summary>
    Private mvarBegins As Integer
    Private mvarEnds As Integer
    Private mvarMBRXMin As Double
    Private mvarMBRXMax As Double
    Private mvarMBRYMin As Double
    Private mvarMBRYMax As Double
    ''' <summary>
    ''' Sum of the lengths of the consecutive vertex-to-vertex segments of this part.
    ''' </summary>
    Private mvarPerimeter As Double
    ''' <summary>
    ''' ReadShapeRecord sets this True only for an anticlockwise ring in a polygon with more than
    ''' one part; its optional hole re-check can clear it again, and polyline parts always get
    ''' False.
    ''' </summary>
    Private mvarIsHole As Boolean
    ''' <summary>
    ''' For polygon rings this is the negated half sum of the fan cross products, so a clockwise
    ''' ring is positive and an anticlockwise one negative; polyline parts get 0.
    ''' </summary>
    Private mvarArea As Double
    ''' <summary>
    ''' Polygon rings get their area-weighted centroid when their cross sum is nonzero; polyline
    ''' parts get the point halfway along their length.
    ''' </summary>
    Private mvarCentroidX As Double
    Private mvarCentroidY As Double
    Private mvarDirection As eDirection
    ''' <summary>
    ''' Filled only for multipatch records, from the part type array that follows the parts index.
    ''' </summary>
    Private mvarPartType As Vertices.crpPartType
    ''' <summary>
    ''' Left at 0 when the record carries no Z values.
    ''' </summary>
    Private mvarzMin As Double
    Private mvarzMax As Double
    ''' <summary>
    ''' Object rather than Double so DBNull can mark a missing range. ReadShapeRecord stores only
    ''' measures above -1.0E+38, so a part whose lowest measure is the no-data value keeps DBNull
    ''' here even when MeasureMax is set.
    ''' </summary>
    Private mvarMeasureMin As Object = DBNull.Value
    Private mvarMeasureMax As Object = DBNull.Value

    Public Property Begins() As Integer
        Get
            Begins = mvarBegins
        End Get
        Set(ByVal Value As Integer)
            mvarBegins = Value
        End Set
    End Property

    Public Property Ends() As Integer
        Get
            Ends = mvarEnds
        End Get
        Set(ByVal Value As Integer)
            mvarEnds = Value
        End Set
    End Property

    Public Property MBRXMin() As Double
        Get
            MBRXMin = mvarMBRXMin
        End Get
        Set(ByVal Value As Double)
            mvarMBRXMin = Value
        End Set
    End Property

    Public Property MBRXMax() As Double
        Get
            MBRXMax = mvarMBRXMax
        End Get
        Set(ByVal Value As Double)
            mvarMBRXMax = Value
        End Set
    End Property

    Public Property MBRYMin() As Double
        Get
            MBRYMin = mvarMBRYMin
        End Get
        Set(ByVal Value As Double)
            mvarMBRYMin = Value
        End Set
    End Property

    Public Property MBRYMax() As Double
        Get
            MBRYMax = mvarMBRYMax
        End Get
        Set(ByVal Value As Double)
            mvarMBRYMax = Value
        End Set
    End Property

    Public Property Perimeter() As Double
        Get
            Perimeter = mvarPerimeter
        End Get
        Set(ByVal Value As Double)
            mvarPerimeter = Value
        End Set
    End Property

    Public Property IsHole() As Boolean
        Get
            IsHole = mvarIsHole
        End Get
        Set(ByVal Value As Boolean)
            mvarIsHole = Value
        End Set
    End Property

    Public Property Area() As Double
        Get
            Area = mvarArea
        End Get
        Set(ByVal Value As Double)
            mvarArea = Value
        End Set
    End Property

    Public Property CentroidX() As Double
        Get
            CentroidX = mvarCentroidX
        End Get
        Set(ByVal Value As Double)
            mvarCentroidX = Value
        End Set
    End Property

    Public Property CentroidY() As Double
        Get
            CentroidY = mvarCentroidY
        End Get
        Set(ByVal Value As Double)
            mvarCentroidY = Value
        End Set
    End Property

    Public Property Direction() As eDirection
        Get
            Direction = mvarDirection
        End Get
        Set(ByVal Value As eDirection)
            mvarDirection = Value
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

    Public Property zMin() As Double
        Get
            zMin = mvarzMin
        End Get
        Set(ByVal Value As Double)
            mvarzMin = Value
        End Set
    End Property

    Public Property zMax() As Double
        Get
            zMax = mvarzMax
        End Get
        Set(ByVal Value As Double)
            mvarzMax = Value
        End Set
    End Property

    Public Property MeasureMin() As Object
        Get
            MeasureMin = mvarMeasureMin
        End Get
        Set(ByVal Value As Object)
            mvarMeasureMin = Value
        End Set
    End Property

    Public Property MeasureMax() As Object
        Get
            MeasureMax = mvarMeasureMax
        End Get
        Set(ByVal Value As Object)
            mvarMeasureMax = Value
        End Set
    End Property
End Class
