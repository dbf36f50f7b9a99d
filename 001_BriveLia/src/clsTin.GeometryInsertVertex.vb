' Inserts points into a half-edge triangulation and supplies the planar geometry tests used around
' it. Vertices live in _vList, and half-edges name them by one-based position, read as _vList(v2 -
' 1). Triangles live in _tList, and _lastTriangle holds the most recently touched triangle.
' insertPoint asks locatePoint where a point falls, then splits a triangle through insertVertex
' and addVertex, splits an edge through insertEdgeVertex, or reuses an existing vertex;
' insertVertex then repairs the mesh with in-circle edge flips around the new vertex. The other
' routines compute intersections and ring winding, test a vertex against a ring, and walk
' triangles by the edgeType and inDA flags, which they change in place.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Collections.Generic

Partial Public Class clsTin
    ''' <summary>
    ''' Point where segment startVertex to endPoint meets the line of intEdge (from
    ''' intEdge.twinHE.v2 to intEdge.v2), with z interpolated along the segment. Example: start
    ''' (0,0,10), end (10,0,20), edge (5,-1) to (5,1) gives denumerator 0.5 and point (5,0,15).
    ''' A segment parallel to the edge gives Nothing.
    ''' </summary>
    Private Function intersect(ByRef startVertex As clsVertex, ByRef endPoint As clsPoint, ByRef intEdge As clsHEdge) As clsPoint
        Dim divisor, xDiff1, yDiff1, xDiff2, yDiff2 As Double
        Dim denumerator As Double

        Try
            xDiff1 = endPoint.x - startVertex.x
            yDiff1 = endPoint.y - startVertex.y
            xDiff2 = _vList(intEdge.v2 - 1).x - _vList(intEdge.twinHE.v2 - 1).x
            yDiff2 = _vList(intEdge.v2 - 1).y - _vList(intEdge.twinHE.v2 - 1).y

            ' The 2D cross product of the segment direction and the edge direction; zero means
            ' they are parallel, or one has zero length, and Nothing is returned.
            divisor = yDiff1 * xDiff2 - xDiff1 * yDiff2
            ' From here on xDiff1 and yDiff1 hold the offset of startVertex from the edge's v2
            ' end, not the segment direction.
            xDiff1 = startVertex.x - _vList(intEdge.v2 - 1).x
            yDiff1 = startVertex.y - _vList(intEdge.v2 - 1).y
            If divisor = 0 Then
                Debug.Print("Error in calculating intersection")
                Return Nothing
            Else
                ' denumerator is the fraction along startVertex to endPoint at which the edge line
                ' is crossed. It is not clamped, so a value below 0 or above 1 gives a point
                ' outside the segment.
                denumerator = (yDiff2 * xDiff1 - xDiff2 * yDiff1) / divisor
            End If

            Dim x As Double
            Dim y As Double
            Dim z As Single

            x = startVertex.x + denumerator * (endPoint.x - startVertex.x)
            y = startVertex.y + denumerator * (endPoint.y - startVertex.y)

            ' Height is interpolated with the same fraction but stored as Single, so it keeps only
            ' single precision.
            z = startVertex.z + denumerator * (endPoint.z - startVertex.z)

            intersect = New clsPoint(x, y, z)
        Catch ex As Exception
            ' Any exception, such as a v2 index outside _vList, also returns Nothing, so callers
            ' must test the result.
            intersect = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns where segment p1-p2 meets the infinite line through e1 and e2, with the parameter r
    ''' along p1-p2 clamped to the segment ends. Example: p1 (0,0), p2 (10,0), e1 (5,-1), e2 (5,1)
    ''' give denominator 20, numerator1 10, r 0.5 and the point (5,0).
    ''' </summary>
    Private Function lineIntersection(ByVal p1 As clsPoint, ByVal p2 As clsPoint, ByVal e1 As clsPoint, ByVal e2 As clsPoint) As clsPoint
        Dim x As Double
        Dim y As Double

        Try
            Dim denominator As Double
            denominator = (e2.y - e1.y) * (p2.x - p1.x) - (e2.x - e1.x) * (p2.y - p1.y)
            ' Double.Epsilon is the smallest positive Double, so only an exactly zero denominator
            ' returns Nothing; nearly parallel lines still produce a point.
            If Abs(denominator) < Double.Epsilon Then Return Nothing

            Dim numerator1 As Double
            Dim numerator2 As Double
            Dim r As Double
            Dim s As Double

            numerator1 = (e2.x - e1.x) * (p1.y - e1.y) - (e2.y - e1.y) * (p1.x - e1.x)
            numerator2 = (p2.x - p1.x) * (p1.y - e1.y) - (p2.y - p1.y) * (p1.x - e1.x)
            r = numerator1 / denominator
            s = numerator2 / denominator

            ' When r falls outside 0..1 the line meets the segment's extension, and the nearer
            ' endpoint is returned instead, so the result is p1, p2 or a point between them.
            If r > 0 And r < 1 Then
                x = p1.x + r * (p2.x - p1.x)
                y = p1.y + r * (p2.y - p1.y)
            ElseIf r <= 0 Then
                x = p1.x
                y = p1.y
            ElseIf r >= 1 Then
                x = p2.x
                y = p2.y
            End If

            ' The height is set to _zNAN; a caller that needs a z value must supply one itself.
            lineIntersection = New clsPoint(x, y, _zNAN)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Determinant of the 2x2 matrix with columns (x1, y1) and (x2, y2). Note the argument order
    ''' x1, x2, y1, y2: Det2(1, 0, 0, 1) gives 1.
    ''' </summary>
    Private Function Det2(ByVal x1 As Double, ByVal x2 As Double, ByVal y1 As Double, ByVal y2 As Double) As Double
        Try
            Det2 = x1 * y2 - y1 * x2
        Catch ex As Exception
            Det2 = 0.0#
        End Try
    End Function

    ''' <summary>
    ''' Decides a closed vertex ring's winding from the turn at its highest vertex, which lies on
    ''' the ring's convex hull, so one ringOrientation call on it and its neighbours is enough. A
    ''' result of -1 gives True. 0 or 1, or any exception such as an empty list, gives False.
    ''' </summary>
    Private Function isExterior(ByRef vertList As List(Of clsVertex)) As Boolean
        Dim currentVert As clsVertex
        Dim yMax As Double
        Dim iMaxVert As Integer
        Dim vertOrientation As Integer
        Dim iBeforeVert As Integer
        Dim iAfterVert As Integer
        Dim oRing As Integer

        Try
            yMax = vertList(0).y
            iMaxVert = 0
            For i As Integer = 1 To vertList.Count - 1
                currentVert = vertList(i)
                ' The strict comparison keeps the first of several vertices that share the maximum
                ' y.
                If currentVert.y > yMax Then
                    iMaxVert = i
                    yMax = currentVert.y
                End If
            Next

            'find vertices before and after max vertex
            iBeforeVert = iMaxVert - 1
            ' Neighbours wrap around the ends of the list, which is treated as a cyclic ring.
            If iBeforeVert < 0 Then
                iBeforeVert = vertList.Count - 1
            End If

            iAfterVert = iMaxVert + 1
            If iAfterVert > vertList.Count - 1 Then
                iAfterVert = 0
            End If

            ' If both neighbours sit at the top height the three points are collinear, so
            ' iAfterVert is advanced past the flat run until its y differs or it reaches
            ' iBeforeVert.
            If vertList(iBeforeVert).y = vertList(iMaxVert).y And vertList(iAfterVert).y = vertList(iMaxVert).y Then
                Do
                    iAfterVert += 1
                    If iAfterVert > vertList.Count - 1 Then iAfterVert = 0

                Loop While vertList(iMaxVert).y = vertList(iAfterVert).y And iAfterVert <> iBeforeVert

            End If

            oRing = ringOrientation(vertList(iBeforeVert), vertList(iMaxVert), vertList(iAfterVert))

            If oRing = -1 Then
                isExterior = True
                Exit Function
            Else
                isExterior = False
                Exit Function
            End If

        Catch ex As Exception
            isExterior = False
        End Try
    End Function

    ''' <summary>
    ''' Same highest-point winding test as isExterior, for clsPoint rings. Equal-height neighbours
    ''' are skipped in both directions here, and the sign is mapped differently: only 1 gives False,
    ''' so a collinear result of 0 counts as exterior. An exception gives False.
    ''' </summary>
    Private Function isExteriorRing(ByRef pntList As List(Of clsPoint)) As Boolean
        Dim currentPoint As clsPoint
        Dim yMax As Double
        Dim iMaxPnt As Integer
        Dim ptOrientation As Integer
        Dim iBeforePnt As Integer
        Dim iAfterPnt As Integer
        Dim oRing As Integer

        Try
            yMax = pntList(0).y
            iMaxPnt = 0
            For i As Integer = 1 To pntList.Count - 1
                currentPoint = pntList(i)
                If currentPoint.y > yMax Then
                    iMaxPnt = i
                    yMax = currentPoint.y
                End If
            Next

            'find vertices before and after max pt
            iBeforePnt = iMaxPnt
            ' Steps backwards with wrap-around until a point of different height is found, or the
            ' walk returns to iMaxPnt because every point shares that height.
            Do
                iBeforePnt -= 1
                If iBeforePnt < 0 Then iBeforePnt = pntList.Count - 1
            Loop While pntList(iMaxPnt).y = pntList(iBeforePnt).y And iBeforePnt <> iMaxPnt

            iAfterPnt = iMaxPnt
            Do
                iAfterPnt = (iAfterPnt + 1) Mod pntList.Count
            Loop While pntList(iMaxPnt).y = pntList(iAfterPnt).y And iAfterPnt <> iMaxPnt

            ' Both walks can stop on the same index. Example: y values 5, 5, 2 give iMaxPnt 0 and
            ' both walks stop at 2, so iAfterPnt falls back to 1 and the test uses points 2, 0 and
            ' 1.
            If iBeforePnt = iAfterPnt Then
                iAfterPnt -= 1
                If iAfterPnt < 0 Then iAfterPnt = pntList.Count - 1
            End If


            oRing = pntRingOrientation(pntList(iBeforePnt), pntList(iMaxPnt), pntList(iAfterPnt))

            If oRing = 1 Then
                isExteriorRing = False
            Else
                isExteriorRing = True
            End If

        Catch ex As Exception
            isExteriorRing = False
        End Try
    End Function

    ''' <summary>
    ''' Passes the two successive direction vectors of the path p1, p2, q (p2 minus p1, then q minus
    ''' p2) to Algorithms.detSign and returns its result. An exception leaves the Integer default 0.
    ''' </summary>
    Function ringOrientation(ByRef p1 As clsVertex, ByRef p2 As clsVertex, ByRef q As clsVertex) As Integer
        Try
            Dim pq1x As Double
            Dim pq1y As Double
            Dim pq2x As Double
            Dim pq2y As Double
            Dim k As Double

            pq1x = p2.x - p1.x
            pq1y = p2.y - p1.y
            pq2x = q.x - p2.x
            pq2y = q.y - p2.y

            ringOrientation = Algorithms.detSign(pq1x, pq1y, pq2x, pq2y)

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Same computation as ringOrientation for clsPoint arguments; isExteriorRing relies on it.
    ''' </summary>
    Function pntRingOrientation(ByRef p1 As clsPoint, ByRef p2 As clsPoint, ByRef q As clsPoint) As Integer
        Try
            Dim pq1x As Double
            Dim pq1y As Double
            Dim pq2x As Double
            Dim pq2y As Double
            Dim k As Double

            pq1x = p2.x - p1.x
            pq1y = p2.y - p1.y
            pq2x = q.x - p2.x
            pq2y = q.y - p2.y

            pntRingOrientation = Algorithms.detSign(pq1x, pq1y, pq2x, pq2y)

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Point-in-ring test by parity: counts ring edges crossed by a vertical ray running down from
    ''' vert, and an odd count means inside. Example: square (0,0), (10,0), (10,10), (0,10) and vert
    ''' (5,5): the bottom edge spans x 5 and lies below, adding 1, the top edge lies above and adds
    ''' nothing, so the count of 1 gives True. An exception returns the default False.
    ''' </summary>
    Private Function vertexInRing(ByRef vert As clsVertex, ByRef ring As List(Of clsHEdge)) As Boolean
        Dim vertX As Double
        Dim vertY As Double
        Dim interSects As Integer
        Dim upperV As clsVertex
        Dim lowerV As clsVertex
        Dim topX As Double
        Dim bottomX As Double
        Dim nextVx As Double

        vertX = vert.x
        vertY = vert.y
        interSects = 0
        Try
            For i As Integer = 0 To ring.Count - 1
                ' upperV and lowerV are simply the two ends of the half-edge, from its twin's v2
                ' and its own v2; they are not ordered by height.
                upperV = _vList(ring(i).twinHE.v2 - 1)
                lowerV = _vList(ring(i).v2 - 1)
                bottomX = Min(upperV.x, lowerV.x)
                topX = Max(upperV.x, lowerV.x)

                ' Only edges whose ends lie strictly on both sides of vert.x are tested here, so
                ' vertical edges never reach the division below. A ring vertex exactly at vert.x
                ' is handled by the next branch.
                If vertX > bottomX And vertX < topX Then
                    If vertY > (Max(upperV.y, lowerV.y)) Then
                        interSects += 1
                    ElseIf vertY < (Min(upperV.y, lowerV.y)) Then
                        ' Do nothing
                    Else
                        Dim intPY As Double
                        ' Height of the edge at vertX by linear interpolation; the strict x-span
                        ' test above rules out a zero denominator.
                        intPY = upperV.y + (vertX - upperV.x) * (upperV.y - lowerV.y) / (upperV.x - lowerV.x)
                        If intPY < vertY Then
                            interSects += 1
                        End If
                    End If
                ElseIf vertX = lowerV.x Then
                    ' When the ray passes exactly through this edge's v2 end below vert, it counts
                    ' once only if the ring carries on across that x, with the previous vertex
                    ' (upperV) and the next vertex on opposite sides. A vertex the ring merely
                    ' touches adds nothing. ring(i + 1), wrapping to ring(0), is taken as the edge
                    ' continuing from this end, so the ring list must be in order.
                    If lowerV.y < vertY Then
                        If i < ring.Count - 1 Then
                            nextVx = _vList(ring(i + 1).v2 - 1).x
                        Else
                            nextVx = _vList(ring(0).v2 - 1).x
                        End If

                        If vertX < nextVx And vertX > upperV.x Then
                            interSects += 1
                        ElseIf vertX > nextVx And vertX < upperV.x Then
                            interSects += 1
                        End If
                    End If
                End If
            Next

            If interSects Mod 2 = 1 Then
                vertexInRing = True
                Exit Function
            Else
                vertexInRing = False
                Exit Function
            End If
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Starting from the vertices at _vList positions 4 to 7, queues unmarked edges longer than
    ''' dDist with both end numbers at 9 or above. It then repeatedly takes the longest queued edge,
    ''' marks both halves with edgeType 4 and its twin's triangle with inDA -1, and queues that
    ''' triangle's other two sides by the same rules, so the marking spreads across neighbouring
    ''' triangles reached over long edges.
    ''' </summary>
    Private Sub removeFlatTriangles(ByVal dDist As Double)
        Dim dLength As Double
        Dim dAddedLength As Double
        Dim flatEdges As New List(Of clsHEdge)
        Dim currentEdgeDict As New List(Of clsEdge)
        Dim currentVert As clsVertex
        Dim currentEdge As clsHEdge
        Dim firstEdge As clsHEdge
        Dim bEdged As Boolean

        Dim maxEdge As clsHEdge
        Dim maxTwin As clsHEdge
        Dim treatEdge1 As clsHEdge
        Dim treatEdge2 As clsHEdge

        Dim bAdded As Boolean
        Dim addedEdge As clsEdge
        bEdged = False

        Try
            ' Positions 4 to 7 are zero-based, so these are vertex numbers 5 to 8 in v2 terms.
            For j As Integer = 4 To 7
                currentVert = _vList(j)
                firstEdge = currentVert.he
                currentEdge = firstEdge.nextHE

                bEdged = False

                Do While bEdged = False
                    ' currentEdge leaves the vertex, so currentEdge.nextHE is the triangle side
                    ' opposite it; since currentEdge.v2 is where that side starts, both of its
                    ' ends are tested.
                    If currentEdge.nextHE.v2 >= 9 And currentEdge.v2 >= 9 Then
                        'ignore 9 vertex edges
                        If currentEdge.nextHE.edgeType = 0 Then
                            maxEdge = currentEdge.nextHE
                            dLength = maxEdge.edgeLength(_vList)
                            If dLength > dDist Then
                                addedEdge = New clsEdge(maxEdge)
                                addedEdge.edgeLength = dLength
                                'add edge
                                bAdded = False
                                'code neede to insert in order
                                For i As Integer = 0 To currentEdgeDict.Count - 1
                                    ' currentEdgeDict stays sorted longest first: a new edge goes
                                    ' before the first shorter one and after any of equal length.
                                    ' Example: lengths 12 and 8 plus a new 10 give 12, 10, 8.
                                    If addedEdge.edgeLength > currentEdgeDict(i).edgeLength Then
                                        'insert the edge in order
                                        currentEdgeDict.Insert(i, addedEdge)
                                        bAdded = True
                                        Exit For
                                    End If
                                Next
                                If bAdded = False Then
                                    currentEdgeDict.Add(addedEdge)
                                End If
                            End If
                        End If
                    End If

                    ' twinHE.nextHE turns to the next triangle around the vertex; the rotation
                    ' ends when the edge's twin is the starting edge.
                    If currentEdge.twinHE Is firstEdge Then
                        bEdged = True
                    Else
                        currentEdge = currentEdge.twinHE.nextHE
                    End If
                Loop
            Next


            'work out longest edge
            Do While currentEdgeDict.Count > 0

                ' Setting edgeType 4 on both halves keeps this edge out of every later edgeType =
                ' 0 test, so it is not queued again from the triangle on either side.
                maxEdge = currentEdgeDict(0).hEdge 'longest edge
                maxEdge.twinHE.triangle.inDA = -1
                maxEdge.edgeType = 4
                maxEdge.twinHE.edgeType = 4
                currentEdgeDict.RemoveAt(0)
                ' The twin's triangle's other two sides are its nextHE and nextHE.nextHE; each is
                ' queued under the same end-number, type and length rules as the first scan.
                treatEdge1 = maxEdge.twinHE.nextHE
                If treatEdge1.v2 >= 9 And treatEdge1.twinHE.v2 >= 9 Then
                    'ignore 9 vertex edges
                    If treatEdge1.edgeType = 0 Then
                        dLength = treatEdge1.edgeLength(_vList)
                        If dLength > dDist Then
                            addedEdge = New clsEdge(treatEdge1)
                            addedEdge.edgeLength = dLength
                            bAdded = False
                            For i As Integer = 0 To currentEdgeDict.Count - 1
                                If addedEdge.edgeLength > currentEdgeDict(i).edgeLength Then
                                    'insert the edge in order
                                    currentEdgeDict.Insert(i, addedEdge)
                                    bAdded = True
                                    Exit For
                                End If
                            Next
                            If bAdded = False Then
                                currentEdgeDict.Add(addedEdge)
                            End If
                        End If
                    End If
                End If

                treatEdge2 = maxEdge.twinHE.nextHE.nextHE
                If treatEdge2.v2 >= 9 And treatEdge2.twinHE.v2 >= 9 Then
                    'ignore 9 vertex edges

                    If treatEdge2.edgeType = 0 Then
                        dLength = treatEdge2.edgeLength(_vList)
                        If dLength > dDist Then
                            addedEdge = New clsEdge(treatEdge2)
                            addedEdge.edgeLength = dLength
                            bAdded = False
                            For i As Integer = 0 To currentEdgeDict.Count - 1
                                If addedEdge.edgeLength > currentEdgeDict(i).edgeLength Then
                                    'insert the edge in order
                                    currentEdgeDict.Insert(i, addedEdge)
                                    bAdded = True
                                    Exit For
                                End If
                            Next
                            If bAdded = False Then
                                currentEdgeDict.Add(addedEdge)
                            End If
                        End If
                    End If
                End If
            Loop
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Walks a region of triangles from startEdge's triangle. It returns, in visit order, startEdge
    ''' plus each half-edge whose twin triangle has inDA above 0. Unmarked sides facing other
    ''' triangles are crossed, both halves taking edgeType 1 and the entered triangle inDA 1, so the
    ''' region grows as it goes. Sides already at type 1 are crossed unchanged, other types are
    ''' passed over, and the walk stops on reaching startEdge. bSingle stays True only if no side
    ''' was crossed.
    ''' </summary>
    Private Function processInter(ByRef startEdge As clsHEdge, ByRef bSingle As Boolean) As List(Of clsHEdge)
        Dim interEdges As New List(Of clsHEdge)
        Dim currentEdge As clsHEdge
        Dim firstEdge As clsHEdge

        Dim xIntPnt As Double
        Dim yIntPnt As Double
        Dim bEdged As Boolean
        bEdged = False

        Try
            bSingle = True
            ' The edgeType 1 marks stay on the triangulation, so a later walk over these
            ' half-edges takes the crossing branch rather than recording them again.
            startEdge.edgeType = 1
            interEdges.Add(startEdge)
            currentEdge = startEdge.nextHE
            Do While bEdged = False
                If currentEdge.edgeType = 0 And currentEdge.twinHE.edgeType = 0 Then
                    If currentEdge.twinHE.triangle.inDA > 0 Then
                        'get twin's triangle 
                        currentEdge.edgeType = 1
                        interEdges.Add(currentEdge)
                        currentEdge = currentEdge.nextHE

                    Else
                        'triangle not in polygon
                        currentEdge.edgeType = 1
                        currentEdge.twinHE.edgeType = 1
                        currentEdge = currentEdge.twinHE.nextHE
                        ' inDA 1 claims the entered triangle for the region; entering it is what
                        ' sets bSingle to False.
                        currentEdge.triangle.inDA = 1
                        bSingle = False
                    End If

                ElseIf currentEdge.edgeType = 1 Then
                    currentEdge = currentEdge.twinHE.nextHE
                    bSingle = False
                Else
                    currentEdge = currentEdge.nextHE

                End If

                If currentEdge Is startEdge Then
                    bEdged = True
                End If
            Loop


            processInter = interEdges

            Exit Function

        Catch ex As Exception
            ' An exception returns Nothing instead of a partial list, though flags already changed
            ' remain changed.
            processInter = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Performs the same walk and flag updates as processInter but returns midpoints, with z 0, of
    ''' startEdge and of each recorded half-edge, and does not report whether sides were crossed.
    ''' Example: a side from (0,0) to (4,2) contributes (2,1,0).
    ''' </summary>
    Private Function getInterPoints(ByRef startEdge As clsHEdge) As List(Of clsPoint)
        Dim intPoints As New List(Of clsPoint)
        Dim regTriList As New List(Of clsTriangle)
        Dim currentEdge As clsHEdge
        Dim firstEdge As clsHEdge
        Dim currentTriangle As clsTriangle
        Dim nextTriangle As clsTriangle
        Dim xIntPnt As Double
        Dim yIntPnt As Double
        Dim bEdged As Boolean
        bEdged = False

        Try
            xIntPnt = (_vList(startEdge.v2 - 1).x + _vList(startEdge.twinHE.v2 - 1).x) / 2.0#
            yIntPnt = (_vList(startEdge.v2 - 1).y + _vList(startEdge.twinHE.v2 - 1).y) / 2.0#
            intPoints.Add(New clsPoint(xIntPnt, yIntPnt, 0))

            ' Because edgeType and inDA change in place, running this after processInter from the
            ' same start edge finds the sides already marked 1 and crosses them instead of
            ' recording their midpoints.
            startEdge.edgeType = 1
            currentEdge = startEdge.nextHE

            Do While bEdged = False
                If currentEdge.edgeType = 0 And currentEdge.twinHE.edgeType = 0 Then
                    If currentEdge.twinHE.triangle.inDA > 0 Then
                        'get twin's triangle 
                        xIntPnt = (_vList(currentEdge.v2 - 1).x + _vList(currentEdge.twinHE.v2 - 1).x) / 2.0#
                        yIntPnt = (_vList(currentEdge.v2 - 1).y + _vList(currentEdge.twinHE.v2 - 1).y) / 2.0#
                        intPoints.Add(New clsPoint(xIntPnt, yIntPnt, 0))

                        currentEdge.edgeType = 1
                        currentEdge = currentEdge.nextHE
                    Else
                        'triangle not in polygon
                        currentEdge.edgeType = 1
                        currentEdge.twinHE.edgeType = 1
                        currentEdge = currentEdge.twinHE.nextHE
                        currentEdge.triangle.inDA = 1
                    End If

                ElseIf currentEdge.edgeType = 1 Then
                    currentEdge = currentEdge.twinHE.nextHE
                Else
                    currentEdge = currentEdge.nextHE
                End If

                If currentEdge Is startEdge Then
                    bEdged = True
                End If
            Loop

            getInterPoints = intPoints

            Exit Function

        Catch ex As Exception
            getInterPoints = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a vertex at the given coordinates and returns it, or returns the vertex already there.
    ''' locatePoint's result picks the route: a triangle goes to insertVertex, a half-edge to
    ''' insertEdgeVertex, an existing vertex is returned as is, and anything else returns Nothing.
    ''' Failures are logged through tCommon and also return Nothing.
    ''' </summary>
    Private Function insertPoint(ByVal xCoor As Double, ByVal yCoor As Double, ByVal zCoor As Single) As clsVertex
        Dim success As Boolean
        Dim insPoint As clsPoint = Nothing
        Dim newVertex As clsVertex = Nothing
        Dim inpos As Object
        Dim tri As clsTriangle
        Dim currentEdge As clsHEdge
        Dim currentVertex As clsVertex

        Try
            insPoint = New clsPoint(xCoor, yCoor, zCoor)
            inpos = locatePoint(xCoor, yCoor)
            tri = Nothing

            currentEdge = Nothing
            currentVertex = Nothing
            ' TypeOf is False for Nothing, so a Nothing location falls through to the final Else.
            If TypeOf inpos Is clsTriangle Then
                tri = inpos
                If tri IsNot Nothing Then
                    success = insertVertex(insPoint, tri)
                    If success = False Then
                        insertPoint = Nothing
                        Exit Function
                    End If
                End If

                ' The new vertex is read back as the last _vList entry, which relies on the
                ' insertion having appended it, as addVertex does.
                newVertex = _vList(_vList.Count - 1)

            ElseIf TypeOf inpos Is clsHEdge Then
                currentEdge = inpos
                If currentEdge IsNot Nothing Then
                    success = insertEdgeVertex(insPoint, currentEdge)
                    If success = False Then
                        insertPoint = Nothing
                        Exit Function
                    End If
                End If

                newVertex = _vList(_vList.Count - 1)

            ElseIf TypeOf inpos Is clsVertex Then
                currentVertex = inpos
                ' No vertex is added when the point hits an existing one; _lastTriangle still
                ' moves to a triangle at that vertex, and zCoor is not applied.
                _lastTriangle = currentVertex.he.triangle

                newVertex = currentVertex
            Else
                insertPoint = Nothing
                Exit Function
            End If

            insertPoint = newVertex
        Catch ex As Exception
            tCommon.ET_WriteLogEntry("!" + ex.Message + tCommon.ET_GetVerString, "insertPoint", False)
            insertPoint = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Splits triangle into three by joining insVertex to its corners, without checking that the
    ''' vertex lies inside. insVertex is appended, so its one-based number is the new _vList count.
    ''' The original triangle keeps a3he, the first new _tList triangle takes b2he and the second
    ''' takes c4he. The second new triangle is returned.
    ''' </summary>
    Private Function addVertex(ByRef triangle As clsTriangle, ByRef insVertex As clsVertex) As clsTriangle
        Dim c4he As clsHEdge
        Dim b2he As clsHEdge
        Dim a3he As clsHEdge

        Dim a3twin As clsHEdge
        Dim b2twin As clsHEdge
        Dim c4twin As clsHEdge
        Dim a3in As clsHEdge
        Dim b2out As clsHEdge
        Dim b2in As clsHEdge

        Dim ac3tri As clsTriangle
        Dim db2tri As clsTriangle
        Dim svno As Integer

        Try

            ' a3he, b2he and c4he are the triangle's sides in nextHE order, so c4he.v2 is where
            ' a3he starts.
            a3he = triangle.he
            b2he = a3he.nextHE
            c4he = b2he.nextHE

            '1,inset svertex into vertex list
            _vList.Add(insVertex)

            '2,get its index
            svno = _vList.Count

            '3,create two new triangles
            _tList.Add(New clsTriangle)
            _tList.Add(New clsTriangle)

            '4,create 6 new edges
            a3twin = New clsHEdge(svno, a3he.nextHE.nextHE.v2)
            c4twin = New clsHEdge(a3he.nextHE.nextHE.v2, svno)
            a3twin.nextHE = a3he
            a3twin.twinHE = c4twin
            a3twin.triangle = triangle

            ' Each new pair is linked with its twin and triangle. Example: with a3he from C to A,
            ' b2he from A to B and c4he from B to C, and N the new vertex, the results are (C, A,
            ' N) in the original triangle, (A, B, N) in the first new one and (B, C, N) in the
            ' second.
            b2twin = New clsHEdge(svno, a3he.v2)
            a3in = New clsHEdge(a3he.v2, svno)

            a3in.nextHE = a3twin
            a3in.twinHE = b2twin
            a3in.triangle = triangle

            b2out = New clsHEdge(svno, b2he.v2)
            b2in = New clsHEdge(b2he.v2, svno)
            c4twin.nextHE = b2out
            c4twin.twinHE = a3twin
            c4twin.triangle = _tList(_tList.Count - 1)

            b2twin.nextHE = b2he
            b2twin.twinHE = a3in
            b2twin.triangle = _tList(_tList.Count - 2)

            b2out.nextHE = c4he
            b2out.twinHE = b2in
            b2out.triangle = _tList(_tList.Count - 1)

            b2in.nextHE = b2twin
            b2in.twinHE = b2out
            b2in.triangle = _tList(_tList.Count - 2)

            '5, set the nextEdge for the hEdges defining the original triangle
            a3he.nextHE = a3in
            ' The old sides are relinked only after the new half-edges exist, because building
            ' them read a3he.nextHE.nextHE.v2 through the original links.
            b2he.nextHE = b2in
            c4he.nextHE = c4twin

            '6, set the edge for the two new triangles
            triangle.he = a3he
            _tList(_tList.Count - 2).he = b2he
            _tList(_tList.Count - 1).he = c4he
            b2he.triangle = _tList(_tList.Count - 2)
            c4he.triangle = _tList(_tList.Count - 1)

            '8, reset the vertex pointer for the new vertex to the new edge.
            _vList(svno - 1).he = c4twin

            '10, set the last triangle
            addVertex = _tList(_tList.Count - 1)

        Catch ex As Exception
            tCommon.ET_WriteLogEntry("!" + ex.Message + tCommon.ET_GetVerString, "AddVertex", False)
            addVertex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts insPoint into insTri and repairs the triangulation by edge flips. It circles the new
    ''' vertex, testing the side opposite it in each surrounding triangle, and flips that side when
    ''' inCircleDec on the four corners of the two triangles sharing it is negative. Sides without a
    ''' twin, with nonzero edgeType, or with nonzero index on either half are never flipped. Returns
    ''' False if addVertex fails or an exception is logged.
    ''' </summary>
    Private Function insertVertex(ByVal insPoint As clsPoint, ByRef insTri As clsTriangle) As Boolean
        Dim newVert As clsVertex
        Dim newTri As clsTriangle
        Dim triCheck As Boolean
        Dim argEdge2flip As clsHEdge
        Dim argEdge2flipTwin As clsHEdge


        '1. constructs the new vertex, newVert, from the given Point.
        '2. add newVert by calling addVertex which returns the pointer to newTri, the recently updated triangle that contains vertex pt

        Try
            newVert = New clsVertex(insPoint.x, insPoint.y, insPoint.z)
            newTri = addVertex(insTri, newVert)
            If newTri Is Nothing Then
                insertVertex = False
                Exit Function
            Else
                _lastTriangle = newTri

            End If

            triCheck = False
            ' The walk starts and ends at the twin of the new vertex's he, a half-edge leaving the
            ' new vertex; each step moves to the next half-edge leaving it through
            ' v3twin.nextHE.twinHE.
            argEdge2flip = _vList(_vList.Count - 1).he.twinHE


            Dim currentHEdge As clsHEdge

            currentHEdge = argEdge2flip

            Dim nextHEdge As clsHEdge
            Dim dIC As Double


            Dim v3twin As clsHEdge
            Dim v2twin As clsHEdge
            Dim v1twin As clsHEdge
            Dim twinNextHE As clsHEdge
            Dim twinPrevHE As clsHEdge
            Dim temptri As clsTriangle
            Dim twintri As clsTriangle

            Dim flipFace As Double
            Dim tempvertex As Integer
            Dim endVertex As Integer
            Dim twinVertex As Integer
            Dim newvertex As Integer

            Do While triCheck = False
                v3twin = currentHEdge.nextHE
                If v3twin.twinHE Is Nothing Then
                    currentHEdge = v3twin.nextHE.twinHE
                    If currentHEdge Is argEdge2flip Then
                        triCheck = True

                    End If
                ElseIf v3twin.edgeType <> 0 Or v3twin.twinHE.edgeType <> 0 Then
                    currentHEdge = v3twin.nextHE.twinHE
                    If currentHEdge Is argEdge2flip Then
                        triCheck = True
                    End If
                Else


                    If v3twin.index <> 0 Or v3twin.twinHE.index <> 0 Then
                        currentHEdge = v3twin.nextHE.twinHE
                        If currentHEdge Is argEdge2flip Then triCheck = True

                    Else
                        temptri = currentHEdge.triangle
                        ' v3twin.nextHE.nextHE is currentHEdge, so tempvertex and endVertex are
                        ' the ends of the side under test, and newvertex, the end of
                        ' v3twin.nextHE, is the inserted vertex.
                        tempvertex = v3twin.nextHE.nextHE.v2
                        endVertex = v3twin.v2
                        newvertex = v3twin.nextHE.v2


                        v1twin = v3twin.twinHE
                        twintri = v1twin.triangle
                        ' twinVertex is the corner of the neighbouring triangle opposite the side
                        ' under test.
                        twinVertex = v3twin.twinHE.nextHE.v2
                        flipFace = inCircleDec(_vList(tempvertex - 1), _vList(endVertex - 1), _vList(newvertex - 1), _vList(twinVertex - 1))

                        'change edges for flip
                        If flipFace < 0.0# Then

                            nextHEdge = v3twin.nextHE
                            v2twin = nextHEdge.nextHE
                            twinNextHE = v1twin.nextHE
                            twinPrevHE = twinNextHE.nextHE

                            ' endVertex's he is moved off v3twin, and below the other end's off
                            ' v1twin, because after the flip those half-edges end at different
                            ' vertices; the replacement is another half-edge ending at the same
                            ' vertex.
                            If _vList(v3twin.v2 - 1).he Is v3twin Then
                                _vList(v3twin.v2 - 1).he = v3twin.nextHE.twinHE
                            End If

                            If _vList(v1twin.v2 - 1).he Is v1twin Then
                                _vList(v1twin.v2 - 1).he = v1twin.nextHE.twinHE
                            End If

                            ' After the flip v3twin runs from twinVertex to the new vertex and
                            ' v1twin the other way, with the four outer sides shared between
                            ' temptri and twintri. currentHEdge is not advanced, so the next pass
                            ' tests the side that has just become opposite the new vertex in
                            ' temptri.
                            v3twin.v2 = newvertex
                            v3twin.nextHE = v2twin
                            v2twin.nextHE = twinNextHE
                            twinNextHE.nextHE = v3twin
                            twinNextHE.triangle = temptri
                            temptri.he = v3twin

                            v1twin.v2 = twinVertex
                            v1twin.nextHE = twinPrevHE
                            twinPrevHE.nextHE = nextHEdge
                            nextHEdge.nextHE = v1twin
                            nextHEdge.triangle = twintri
                            twintri.he = nextHEdge

                        Else
                            currentHEdge = v3twin.nextHE.twinHE
                            If currentHEdge Is argEdge2flip Then triCheck = True
                        End If

                    End If
                End If

            Loop

            insertVertex = True

        Catch ex As Exception
            tCommon.ET_WriteLogEntry("!" + ex.Message + tCommon.ET_GetVerString, "InsertVertex", False)
            insertVertex = False
        End Try

    End Function

    ''' <summary>
    ''' Splits edge and its twin at insVertex, making four triangles from two. With edge running
    ''' from A to B, C the far corner on its side, D the far corner on the twin's side and N the new
    ''' vertex, the results are oldTri (N, B, C), a new (N, C, A), a new (N, A, D) and oldTriTwin
    ''' (N, D, B); edge itself now starts at N. The last of these new triangles is returned, and
    ''' failures are logged and return Nothing.
    ''' </summary>
    Private Function addEdgeVertex(ByRef edge As clsHEdge, ByRef insVertex As clsVertex, edgeType As Integer, edgeSide As String) As clsTriangle
        Dim newCount As Integer
        Try
            Dim oldTri As clsTriangle
            Dim oldTriTwin As clsTriangle
            Dim e1 As clsHEdge
            Dim e2 As clsHEdge
            Dim e3 As clsHEdge
            Dim e4 As clsHEdge
            Dim e3Twin As clsHEdge
            Dim e4Twin As clsHEdge
            Dim newIn1 As clsHEdge
            Dim newOut1 As clsHEdge
            Dim newIn2 As clsHEdge
            Dim newOut2 As clsHEdge
            Dim newIn3 As clsHEdge
            Dim newOut3 As clsHEdge

            e4Twin = edge
            e3Twin = edge.twinHE
            oldTri = e4Twin.triangle
            oldTriTwin = e3Twin.triangle
            e1 = e4Twin.nextHE
            e2 = e1.nextHE
            e3 = e3Twin.nextHE
            e4 = e3.nextHE

            '3, Insert two new triangles into the triangle list.
            _vList.Add(insVertex)
            newCount = _vList.Count
            _tList.Add(New clsTriangle)
            _tList.Add(New clsTriangle)


            ' The new C-N edge takes edgeType on its C-to-N half when edgeSide is "In", on its
            ' N-to-C half when "Out", on both for "Both", and 0 for any other string.
            newIn1 = New clsHEdge(e4Twin.nextHE.v2, newCount)
            newOut1 = New clsHEdge(newCount, e4Twin.nextHE.v2)
            newIn1.nextHE = e4Twin
            newIn1.twinHE = newOut1
            newIn1.triangle = oldTri
            If edgeSide = "In" Or edgeSide = "Both" Then
                newIn1.edgeType = edgeType
            Else
                newIn1.edgeType = 0
            End If

            newIn2 = New clsHEdge(e3Twin.v2, newCount)
            newOut2 = New clsHEdge(newCount, e3Twin.v2)
            newIn2.nextHE = newOut1
            newIn2.twinHE = newOut2
            newIn2.triangle = _tList(_tList.Count - 2)
            ' The A-N halves copy the types of edge and its twin, which keep theirs, so both
            ' pieces of the split edge keep the original type on each side; the D-N pair gets no
            ' type here.
            newIn2.edgeType = e4Twin.edgeType

            newIn3 = New clsHEdge(e3Twin.nextHE.v2, newCount)
            newOut3 = New clsHEdge(newCount, e3Twin.nextHE.v2)
            newIn3.nextHE = newOut2
            newIn3.twinHE = newOut3
            newIn3.triangle = _tList(_tList.Count - 1)
            ' e3Twin will end at N instead of A, so if A's he points at e3Twin it is moved to e3's
            ' twin, which also ends at A.
            If _vList(e3Twin.v2 - 1).he Is e3Twin Then _vList(e3Twin.v2 - 1).he = e3Twin.nextHE.twinHE

            newOut1.nextHE = e2
            newOut1.twinHE = newIn1
            newOut1.triangle = _tList(_tList.Count - 2)

            If edgeSide = "Out" Or edgeSide = "Both" Then
                newOut1.edgeType = edgeType
            Else
                newOut1.edgeType = 0
            End If

            newOut2.nextHE = e3
            newOut2.twinHE = newIn2
            newOut2.triangle = _tList(_tList.Count - 1)
            newOut2.edgeType = e3Twin.edgeType

            newOut3.nextHE = e4
            newOut3.twinHE = newIn3
            newOut3.triangle = oldTriTwin

            e1.nextHE = newIn1
            e2.nextHE = newIn2
            e2.triangle = _tList(_tList.Count - 2)
            e3.nextHE = newIn3
            e3.triangle = _tList(_tList.Count - 1)

            ' e3Twin is rewired last so that the earlier reads of e3Twin.v2 and e3Twin.nextHE
            ' still see the original links.
            e3Twin.v2 = newCount
            e3Twin.nextHE = newOut3

            oldTri.he = e4Twin
            _tList(_tList.Count - 2).he = newOut1
            _tList(_tList.Count - 1).he = newOut2
            oldTriTwin.he = newOut3

            _vList(newCount - 1).he = e3Twin
            addEdgeVertex = _tList(_tList.Count - 1)

        Catch ex As Exception
            tCommon.ET_WriteLogEntry("!" + ex.Message + tCommon.ET_GetVerString, "addEdgeVertex", False)
            addEdgeVertex = Nothing
        End Try
    End Function


End Class
