''' <summary>
''' Directed edge of clsTopology: runs from node n1 to node n2 (keys "x|y") along segment
''' segmentID. edgeDirection is True when it follows the file's point order; twinE runs back.
''' segAngle is the departure angle in degrees; nextE, set on the incoming twin, is the next
''' outgoing edge in angle order. polyID: 0 not walked, -1 walked, 1 and up ring number.
''' </summary>
Public Class clsTopEdge
    Protected _n1 As String
    Protected _n2 As String
    Protected _segmentID As Integer
    Protected _twinE As clsTopEdge
    Protected _nextE As clsTopEdge
    Protected _edgeDirection As Boolean
    Protected _segAngle As Double
    Protected _polyID As Integer
    Public Sub New(ByVal n1 As String, ByVal n2 As String, ByVal segmentID As Integer)
        _n1 = n1
        _n2 = n2
        _segmentID = segmentID
        _polyID = 0
    End Sub
    'Properties
    Public ReadOnly Property n1() As String
        Get
            Return _n1
        End Get
    End Property
    Public ReadOnly Property n2() As String
        Get
            Return _n2
        End Get
    End Property
    Public ReadOnly Property segmentID() As Integer
        Get
            Return _segmentID
        End Get
    End Property
    Public Property twinE() As clsTopEdge
        Get
            Return _twinE
        End Get
        Set(ByVal value As clsTopEdge)
            _twinE = value
        End Set
    End Property
    Public Property nextE() As clsTopEdge
        Get
            Return _nextE
        End Get
        Set(ByVal value As clsTopEdge)
            _nextE = value
        End Set
    End Property
    Public Property edgeDirection() As Boolean
        Get
            Return _edgeDirection
        End Get
        Set(ByVal value As Boolean)
            _edgeDirection = value
        End Set
    End Property
    Public Property segAngle() As Double
        Get
            Return _segAngle
        End Get
        Set(ByVal value As Double)
            _segAngle = value
        End Set
    End Property
    Public Property polyID() As Integer
        Get
            Return _polyID
        End Get
        Set(ByVal value As Integer)
            _polyID = value
        End Set
    End Property
End Class
