''' <summary>
''' Holds a mutable planar point as x and y coordinates plus a short type code. clsTopRing.contains
''' copies points whose type is 0 straight into its polygon and passes any other type, with its
''' neighbours, to Algorithms.addArcPoints.
''' </summary>
Public Class clsTopPnt
    Protected _x As Double
    Protected _y As Double
    Protected _type As Short
    Public Sub New(ByVal xCoor As Double, ByVal yCoor As Double, ByVal pType As Short)
        _x = xCoor
        _y = yCoor
        _type = pType
    End Sub
    'Properties
    Public Property x() As Double
        Get
            Return _x
        End Get
        Set(ByVal value As Double)
            _x = value
        End Set
    End Property
    Public Property y() As Double
        Get
            Return _y
        End Get
        Set(ByVal value As Double)
            _y = value
        End Set
    End Property
    Public Property pType() As Short
        Get
            Return _type
        End Get
        Set(ByVal value As Short)
            _type = value
        End Set
    End Property



End Class
