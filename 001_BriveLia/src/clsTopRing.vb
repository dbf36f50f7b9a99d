''' <summary>
''' Represents a closed ring as a circular chain of edges, entered at startEdge and followed through
''' each edge's nextE until the chain returns to that same edge object. Each edge names a segment
''' whose point list is held outside the ring, so contains needs that dictionary to rebuild the
''' ring's vertices. The bounding extent, inner ring list and label ID are stored for callers, and
''' extentArea is derived from the stored extent.
''' </summary>
Public Class clsTopRing

    Protected _ringID As Integer
    Protected _startEdge As clsTopEdge
    Protected _orient As Integer
    ''' <summary>
    ''' The four extent fields are only read and written through their properties here, so
    ''' extentArea reflects whatever a caller last assigned, or 0 if none was set.
    ''' </summary>
    Protected _xMin As Double
    Protected _xMax As Double
    Protected _yMin As Double
    Protected _yMax As Double
    ''' <summary>
    ''' Created empty in the constructor, so it is not Nothing unless a caller assigns Nothing
    ''' through the setter.
    ''' </summary>
    Protected _innerRingList As List(Of clsTopRing)
    ''' <summary>
    ''' Starts at -1 until a caller assigns a label.
    ''' </summary>
    Protected _labelID As Integer
    Public Sub New(ByVal objID As Integer, ByRef startE As clsTopEdge)

        _ringID = objID
        _startEdge = startE
        _orient = 0
        _innerRingList = New List(Of clsTopRing)
        _labelID = -1

    End Sub
    Public Property ringID() As Integer
        Get
            Return _ringID
        End Get
        Set(ByVal value As Integer)
            _ringID = value
        End Set
    End Property
    Public Property startEdge() As clsTopEdge
        Get
            Return _startEdge
        End Get
        Set(ByVal value As clsTopEdge)
            _startEdge = value
        End Set
    End Property
    Public Property ringOrientation() As Integer
        Get
            Return _orient
        End Get
        Set(ByVal value As Integer)
            _orient = value
        End Set
    End Property
    Public Property xMin() As Double
        Get
            Return _xMin
        End Get
        Set(ByVal value As Double)
            _xMin = value
        End Set
    End Property
    Public Property xMax() As Double
        Get
            Return _xMax
        End Get
        Set(ByVal value As Double)
            _xMax = value
        End Set
    End Property
    Public Property yMin() As Double
        Get
            Return _yMin
        End Get
        Set(ByVal value As Double)
            _yMin = value
        End Set
    End Property
    Public Property yMax() As Double
        Get
            Return _yMax
        End Get
        Set(ByVal value As Double)
            _yMax = value
        End Set
    End Property

    Public Property innerRingList() As List(Of clsTopRing)
        Get
            Return _innerRingList
        End Get
        Set(ByVal value As List(Of clsTopRing))
            _innerRingList = value
        End Set
    End Property
    Public Property labelID() As Integer
        Get
            Return _labelID
        End Get
        Set(ByVal value As Integer)
            _labelID = value
        End Set
    End Property
    Public ReadOnly Property extentArea As Double
        Get
            ' Width times height of the stored extent, e.g. xMin 0, xMax 4, yMin 1, yMax 3 gives 4
            ' * 2 = 8.
            Return (_xMax - _xMin) * (_yMax - _yMin)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the ring's vertex list from segDict, then casts a ray from testPnt toward smaller x
    ''' and counts edge crossings; an odd count means inside.
    ''' </summary>
    Public Function contains(ByVal testPnt As clsTopPnt, ByRef segDict As Dictionary(Of Integer, List(Of clsTopPnt))) As Boolean

        Try
            Dim testPntColl As New List(Of clsTopPnt)
            Dim firstEdge As clsTopEdge = _startEdge
            Dim currE As clsTopEdge = firstEdge
            Dim doWhile As Boolean = True

            Do While doWhile

                ' A missing segment ID throws, and the Catch below turns that into False.
                Dim pList As List(Of clsTopPnt) = segDict(currE.segmentID)

                ' Edges flagged with edgeDirection read their segment's points forwards and all
                ' others read them backwards, so vertices follow the ring's order.
                If currE.edgeDirection Then
                    For p As Integer = 0 To pList.Count - 1
                        If testPntColl.Count > 0 Then
                            ' A point equal to the last one added is skipped, since adjacent
                            ' segments share their end points.
                            If pList(p).x = testPntColl(testPntColl.Count - 1).x And pList(p).y = testPntColl(testPntColl.Count - 1).y Then
                                'These replicate points must be removed during the topText.createPolygons  i hope this addition works
                            ElseIf pList(p).pType = 0 Then
                                testPntColl.Add(pList(p))
                            Else 'Add arc points replacing removed ank or line segment tic(s)
                                ' The neighbours at p - 1 and p + 1 must exist; an arc point at
                                ' either end of the list throws and the method returns False.
                                Algorithms.addArcPoints(testPntColl, pList(p), pList(p - 1), pList(p + 1), currE.edgeDirection)
                            End If

                        Else 'This is the first point on the edge
                            If pList(p).pType = 0 Then
                                testPntColl.Add(pList(p))
                            Else
                                Algorithms.addArcPoints(testPntColl, pList(p), pList(p - 1), pList(p + 1), currE.edgeDirection)

                            End If

                        End If
                    Next
                Else
                    For p As Integer = pList.Count - 1 To 0 Step -1
                        If testPntColl.Count > 0 Then
                            If pList(p).x = testPntColl(testPntColl.Count - 1).x And pList(p).y = testPntColl(testPntColl.Count - 1).y Then
                                'These replicate points must be removed during the topText.createPolygons  i hope this addition works
                            ElseIf pList(p).pType = 0 Then
                                testPntColl.Add(pList(p))
                            Else

                                Algorithms.addArcPoints(testPntColl, pList(p), pList(p - 1), pList(p + 1), currE.edgeDirection)

                            End If

                        Else 'This is the first point on the edge
                            If pList(p).pType = 0 Then
                                testPntColl.Add(pList(p))
                            Else

                                Algorithms.addArcPoints(testPntColl, pList(p), pList(p - 1), pList(p + 1), currE.edgeDirection)


                            End If

                        End If

                    Next
                End If
                currE = currE.nextE

                ' Compared by reference, so the walk stops only when the chain closes on the very
                ' start edge object.
                If currE Is firstEdge Then doWhile = False

            Loop

            ' p1 starts at the last vertex, so the first edge tested is the closing edge from last
            ' to first; an empty list skips the loop and returns False.
            Dim p1 As Integer = testPntColl.Count - 1
            Dim InSide As Boolean = False

            For p0 As Integer = 0 To testPntColl.Count - 1
                ' One end strictly below testPnt.y and the other at or above it, so a vertex at
                ' ray height is counted once and horizontal edges never reach the division.
                If (testPntColl(p0).y < testPnt.y And testPntColl(p1).y >= testPnt.y) _
          Or (testPntColl(p1).y < testPnt.y And testPntColl(p0).y >= testPnt.y) Then

                    ' X of the edge at testPnt.y; for square (0,0),(4,0),(4,4),(0,4) and point
                    ' (2,2), only edge x=0 lies left, one crossing, inside.
                    If (testPntColl(p0).x + (testPnt.y - testPntColl(p0).y) / (testPntColl(p1).y - testPntColl(p0).y) _
                     * (testPntColl(p1).x - testPntColl(p0).x) < testPnt.x) Then
                        InSide = Not InSide
                    End If
                End If
                p1 = p0
            Next p0

            Return InSide

        Catch ex As Exception

            ' Any failure reads as outside.
            Return False
        End Try

    End Function
End Class
