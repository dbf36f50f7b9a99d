' Maintains a half-edge triangulation held in _vList and _tList. It splits an edge with a new
' vertex, restores the Delaunay condition around an inserted vertex by flipping edges, finds the
' vertex, edge or triangle under a point, and derives junction, start and end points for polylines
' laid across edges. A half-edge stores only its head vertex, as a 1-based index read through
' _vList(v - 1), so its tail is found as nextHE.nextHE.v2. A vertex's he is kept as a half-edge
' that ends at that vertex, and the methods here that change a half-edge's head move that pointer
' first. The insertion methods set _lastTriangle so that the next locatePoint search can start
' near the latest change.
Option Strict Off
Option Explicit On

Partial Public Class clsTin

#Region "Class Methods"

    ''' <summary>
    ''' Splits the edge shared by tr1 (which holds edge) and tr0 (which holds its twin) at
    ''' insVertex, turning two triangles into four. Take edge as P→Q inside tr1 (P, Q, R) and its
    ''' twin Q→P inside tr0 (Q, P, S), and call the new vertex N. Then tr1 becomes N→Q, Q→R, R→N and
    ''' tr0 becomes Q→N, N→S, S→Q. The two appended triangles are P→N, N→R, R→P and P→S, S→N, N→P.
    ''' Returns the R→N half-edge, tagged with edgeMarker, or Nothing after logging an exception.
    ''' </summary>
    Private Function addEdgeVertexPoly(ByRef edge As clsHEdge, ByRef insVertex As clsVertex, ByVal edgeMarker As Integer, ByRef edgeList As List(Of clsHEdge)) As clsHEdge

        Try

            Dim eLenght1 As Double
            Dim eLenght2 As Double
            Dim ePresent As Integer
            Dim eIndex As Integer

            Dim hee0 As clsHEdge
            Dim hee1 As clsHEdge
            Dim he2 As clsHEdge
            Dim he3 As clsHEdge
            Dim he4 As clsHEdge
            Dim he5 As clsHEdge
            Dim he6 As clsHEdge
            Dim he7 As clsHEdge
            Dim he8 As clsHEdge
            Dim he9 As clsHEdge
            Dim he10 As clsHEdge
            Dim he11 As clsHEdge

            Dim tr0 As clsTriangle
            Dim tr1 As clsTriangle

            'Store important elements of edge

            hee1 = edge
            ' An edge without a twin makes the reads below throw, and the catch then returns
            ' Nothing.
            hee0 = edge.twinHE
            tr1 = hee1.triangle
            tr0 = hee0.triangle
            he2 = hee1.nextHE
            he3 = he2.nextHE
            he4 = hee0.nextHE
            he5 = he4.nextHE

            'Add vertex

            _vList.Add(insVertex)
            ' ePresent is the new vertex's 1-based number, matching the v2 convention. With 10
            ' vertices before the add it is 11, and the vertex lives at _vList(10).
            ePresent = _vList.Count

            ' The two new triangles are reached below only as _tList(Count - 2) and _tList(Count -
            ' 1), so nothing may be appended to _tList before this method ends.
            _tList.Add(New clsTriangle)
            _tList.Add(New clsTriangle)

            'Handle all HE

            he6 = New clsHEdge(hee1.nextHE.v2, ePresent)
            he7 = New clsHEdge(ePresent, hee1.nextHE.v2)

            he6.nextHE = hee1
            he6.twinHE = he7
            he6.triangle = tr1
            he6.index = edgeMarker

            ' he8 (P→N) and he9 (N→P) replace the P half of the split edge. he8 inherits hee1's
            ' edgeType and index and he9 inherits hee0's, so the markings of the original edge
            ' survive on both halves.
            he8 = New clsHEdge(hee0.v2, ePresent)
            he9 = New clsHEdge(ePresent, hee0.v2)

            he8.nextHE = he7
            he8.twinHE = he9
            he8.triangle = _tList(_tList.Count - 2)
            he8.edgeType = hee1.edgeType
            he8.index = hee1.index

            ' Placing he8 just before hee1 keeps an edge chain in order, since P→N followed by N→Q
            ' runs in the original direction.
            If edgeList.Contains(hee1) Then
                eIndex = edgeList.IndexOf(hee1)
                edgeList.Insert(eIndex, he8)
            End If

            ' he10 and he11 form the S–N pair inside the old tr0, so they get no edgeType or
            ' index.
            he10 = New clsHEdge(hee0.nextHE.v2, ePresent)
            he11 = New clsHEdge(ePresent, hee0.nextHE.v2)

            he10.nextHE = he9
            he10.twinHE = he11
            he10.triangle = _tList(_tList.Count - 1)

            ' Vertex P may still point at hee0, which is about to end at N instead. Its pointer
            ' moves to the twin of he4 (S→P), which still ends at P. This check must run while
            ' hee0.v2 still holds P.
            If _vList(hee0.v2 - 1).he Is hee0 Then _vList(hee0.v2 - 1).he = hee0.nextHE.twinHE

            he7.nextHE = he3
            he7.twinHE = he6
            he7.triangle = _tList(_tList.Count - 2)

            he9.nextHE = he4
            he9.twinHE = he8
            he9.triangle = _tList(_tList.Count - 1)
            he9.edgeType = hee0.edgeType
            he9.index = hee0.index

            ' he9 goes right after hee0, so the chain reads Q→N and then N→P.
            If edgeList.Contains(hee0) Then
                eIndex = edgeList.IndexOf(hee0)
                edgeList.Insert(eIndex + 1, he9)
            End If

            he11.nextHE = he5
            he11.twinHE = he10
            he11.triangle = tr0

            ' Rewires the four old outer half-edges into their new cycles. he3 moves into the
            ' first appended triangle and he4 into the second.
            he2.nextHE = he6
            he3.nextHE = he8
            he3.triangle = _tList(_tList.Count - 2)
            he4.nextHE = he10
            he4.triangle = _tList(_tList.Count - 1)
            ' Only hee0's head changes. hee1 keeps its head Q, and its tail becomes N simply
            ' because he6 (R→N) now precedes it in the cycle.
            hee0.v2 = ePresent
            hee0.nextHE = he11

            'Handle all triangles

            tr1.he = hee1
            _tList(_tList.Count - 2).he = he7
            _tList(_tList.Count - 1).he = he9
            tr0.he = he11

            'Handle vertex

            _vList(ePresent - 1).he = hee0
            ' The last appended triangle becomes the start hint for the next locatePoint call.
            _lastTriangle = _tList(_tList.Count - 1)

            'Return new edge

            addEdgeVertexPoly = he6

        Catch ex As Exception

            ' Links changed before the exception are left as they are. The caller only sees
            ' Nothing.
            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "addEdgeVertexPoly", False)
            addEdgeVertexPoly = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Inserts insPoint through addEdgeVertex and then walks around the new vertex V, flipping
    ''' edges that fail the in-circle test. curEdge always leaves V, and farEdge is the side of its
    ''' triangle opposite V. farEdge.nextHE.twinHE is the next half-edge leaving V around the fan,
    ''' and the walk ends on returning to firstEdge. Returns True, or False after logging an
    ''' exception.
    ''' </summary>
    Private Function insertEdgeVertex(ByVal insPoint As clsPoint, ByRef insEdge As clsHEdge) As Boolean


        Try

            'Boolean variables

            Dim endOfLoop As Boolean

            'Create a new vertex and insert it   

            Dim insVertex As New clsVertex(insPoint.x, insPoint.y, insPoint.z)
            Dim insTriangle As clsTriangle = addEdgeVertex(insEdge, insVertex, 0, "Both")

            _lastTriangle = insTriangle

            'Prepare to flip edges if necessary   

            endOfLoop = False
            ' V's he ends at V, so its twin leaves V and serves as the start and end of the
            ' rotation.
            Dim firstEdge As clsHEdge = _vList(_vList.Count - 1).he.twinHE
            Dim curEdge As clsHEdge = firstEdge

            Do

                'Define two triangles that share curEdge so that newTriangle always follows oldTriangle.

                Dim oldTriangle As clsTriangle
                Dim newTriangle As clsTriangle
                Dim farEdge As clsHEdge
                Dim newApex As Integer
                Dim opposite As Integer
                Dim oldApex As Integer
                Dim oppositeEdge As clsHEdge
                Dim newOpposite As Integer

                ' farEdge is left unflipped when it has no twin (a hull side), when either of its
                ' halves has a nonzero edgeType, or when either half has a nonzero index. In each
                ' of these cases the walk simply moves on.
                farEdge = curEdge.nextHE
                If farEdge.twinHE Is Nothing Then

                    curEdge = farEdge.nextHE.twinHE
                    If curEdge Is firstEdge Then endOfLoop = True

                Else

                    If Not farEdge.edgeType = 0 Or Not farEdge.twinHE.edgeType = 0 Then
                        curEdge = farEdge.nextHE.twinHE
                        If curEdge Is firstEdge Then endOfLoop = True
                    Else
                        If Not farEdge.index = 0 Or Not farEdge.twinHE.index = 0 Then
                            curEdge = farEdge.nextHE.twinHE
                            If curEdge Is firstEdge Then endOfLoop = True
                        Else

                            ' With curEdge as V→X and farEdge as X→Y: newApex is X, oldApex is Y,
                            ' opposite is V, and newOpposite is W, the vertex beyond farEdge. A
                            ' negative inCircleDec result for X, Y, V, W flips the diagonal XY
                            ' into VW.
                            newTriangle = curEdge.triangle
                            newApex = farEdge.nextHE.nextHE.v2
                            oldApex = farEdge.v2
                            opposite = farEdge.nextHE.v2
                            oppositeEdge = farEdge.twinHE
                            oldTriangle = oppositeEdge.triangle
                            newOpposite = farEdge.twinHE.nextHE.v2

                            If inCircleDec(_vList(newApex - 1), _vList(oldApex - 1), _vList(opposite - 1), _vList(newOpposite - 1)) < 0 Then

                                Dim nextHE As clsHEdge
                                Dim nextTwin As clsHEdge
                                Dim prevHE As clsHEdge
                                Dim prevTwin As clsHEdge

                                ' nextHE is Y→V, nextTwin is curEdge itself (V→X), prevHE is X→W
                                ' and prevTwin is W→Y. farEdge and oppositeEdge are reused as the
                                ' new diagonal.
                                nextHE = farEdge.nextHE
                                nextTwin = nextHE.nextHE
                                prevHE = oppositeEdge.nextHE
                                prevTwin = prevHE.nextHE

                                'Check whether farEdge or oppositeEdge are starting points of their vertices - if so, assign new starting points

                                If _vList(farEdge.v2 - 1).he Is farEdge Then _vList(farEdge.v2 - 1).he = farEdge.nextHE.twinHE
                                ' As the line above does for Y, X's pointer moves to W→X if it was
                                ' oppositeEdge. Both moves must happen before the v2 changes
                                ' below, which stop farEdge ending at Y and oppositeEdge ending at
                                ' X.
                                If _vList(oppositeEdge.v2 - 1).he Is oppositeEdge Then _vList(oppositeEdge.v2 - 1).he = oppositeEdge.nextHE.twinHE

                                ' farEdge becomes W→V, and newTriangle becomes the cycle W→V, V→X,
                                ' X→W, with prevHE moved into it.
                                farEdge.v2 = opposite
                                farEdge.nextHE = nextTwin

                                nextTwin.nextHE = prevHE
                                prevHE.nextHE = farEdge

                                prevHE.triangle = newTriangle
                                newTriangle.he = farEdge

                                ' oppositeEdge becomes V→W, and oldTriangle becomes the cycle V→W,
                                ' W→Y, Y→V, with nextHE moved into it.
                                oppositeEdge.v2 = newOpposite
                                oppositeEdge.nextHE = prevTwin

                                prevTwin.nextHE = nextHE
                                nextHE.nextHE = oppositeEdge
                                nextHE.triangle = oldTriangle
                                ' curEdge is not advanced after a flip, so V→X is tested again
                                ' against its new far edge X→W. Only a passed test or a skipped
                                ' edge moves the walk on, and only those steps can end the loop.
                                oldTriangle.he = nextHE

                            Else
                                ' The edge passes the test, so the walk moves to V→Y, the next
                                ' half-edge leaving V.
                                curEdge = farEdge.nextHE.twinHE
                                If curEdge Is firstEdge Then endOfLoop = True

                            End If

                        End If
                    End If
                End If

            Loop Until endOfLoop

            'Return value

            insertEdgeVertex = True

        Catch ex As Exception

            ' On an exception the log entry is written and False is returned. Flips already made
            ' stay in place.
            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "insertEdgeVertex", False)
            insertEdgeVertex = False

        End Try

    End Function

    ''' <summary>
    ''' For three edges meeting in a T, finds where the straight line formed by the two nearly
    ''' opposite polylines meets the third polyline. Entry i of linesList belongs to edgeList(i).
    ''' When the entry exists, its first two points give the direction. When it is Nothing, the
    ''' polyline is fetched from lineDict by the edge's midpoint key and its last two points are
    ''' used. Returns lineIntersection's point, or Nothing when a count is not 3, a key or point is
    ''' missing, no pair is opposite, or an exception occurs.
    ''' </summary>
    Private Function findCenterTjunction(ByRef edgeList As List(Of clsHEdge), ByRef linesList As List(Of List(Of clsPoint)), ByRef lineDict As Dictionary(Of String, List(Of clsPoint))) As clsPoint

        Dim key1, key2, key3 As String
        Dim line1P1, line1P2, line2P1, line2P2, line3P1, line3P2 As clsPoint
        Dim slope1, slope2, slope3, center1X, center2X, center3X, center1Y, center2Y, center3Y, epsilon As Double
        Dim retrievedLine1, retrievedLine2, retrievedLine3 As List(Of clsPoint)
        Dim do1, do2, do3 As Boolean


        Try

            key1 = String.Empty
            key2 = String.Empty
            key3 = String.Empty
            line1P1 = Nothing
            line1P2 = Nothing
            line2P1 = Nothing
            line2P2 = Nothing
            line3P1 = Nothing
            line3P2 = Nothing
            ' epsilon is the angular tolerance, five times _pi/180, for treating two directions as
            ' opposite.
            epsilon = (_pi / 180) * 5

            'check dimensions

            If Not edgeList.Count = 3 Or Not linesList.Count = 3 Then Return Nothing

            'determine center  edge lines

            If linesList(0) Is Nothing Then

                center1X = (_vList(edgeList(0).v2 - 1).x + _vList(edgeList(0).twinHE.v2 - 1).x) / 2
                center1Y = (_vList(edgeList(0).v2 - 1).y + _vList(edgeList(0).twinHE.v2 - 1).y) / 2

                ' The key is the midpoint's x and y, each to ten decimals, joined by "|". A
                ' midpoint of (1.5, 2) gives "1.5000000000|2.0000000000", and a lookup only hits
                ' an entry stored with exactly that text.
                key1 = center1X.ToString("F10") & "|" & center1Y.ToString("F10")

                If lineDict.ContainsKey(key1) Then

                    retrievedLine1 = lineDict(key1)

                    ' For a dictionary polyline, P1 is the last point and P2 the one before it, so
                    ' P1→P2 points back from its end. do1 = False records that trimming happens at
                    ' the end.
                    line1P1 = retrievedLine1(retrievedLine1.Count - 1)
                    line1P2 = retrievedLine1(retrievedLine1.Count - 2)

                    do1 = False

                Else
                    Return Nothing
                End If

            Else

                If linesList(0).Count > 1 Then

                    retrievedLine1 = linesList(0)

                    ' For a linesList polyline, P1 is the first point and P2 the second. do1 =
                    ' True makes trimming remove the first point.
                    line1P1 = retrievedLine1(0)
                    line1P2 = retrievedLine1(1)

                    do1 = True

                Else
                    Return Nothing
                End If

            End If

            ' Negative Atan2 angles are shifted up by 2*_pi, so the three slopes share one
            ' non-negative range before they are compared.
            slope1 = Math.Atan2(line1P2.y - line1P1.y, line1P2.x - line1P1.x)
            If slope1 < 0 Then slope1 = slope1 + 2 * _pi

            If linesList(1) Is Nothing Then

                center2X = (_vList(edgeList(1).v2 - 1).x + _vList(edgeList(1).twinHE.v2 - 1).x) / 2
                center2Y = (_vList(edgeList(1).v2 - 1).y + _vList(edgeList(1).twinHE.v2 - 1).y) / 2

                key2 = center2X.ToString("F10") & "|" & center2Y.ToString("F10")

                If lineDict.ContainsKey(key2) Then

                    retrievedLine2 = lineDict(key2)

                    line2P1 = retrievedLine2(retrievedLine2.Count - 1)
                    line2P2 = retrievedLine2(retrievedLine2.Count - 2)

                    do2 = False

                Else
                    Return Nothing
                End If

            Else

                If linesList(1).Count > 1 Then

                    retrievedLine2 = linesList(1)

                    line2P1 = retrievedLine2(0)
                    line2P2 = retrievedLine2(1)

                    do2 = True

                Else
                    Return Nothing
                End If

            End If

            slope2 = Math.Atan2(line2P2.y - line2P1.y, line2P2.x - line2P1.x)
            If slope2 < 0 Then slope2 = slope2 + 2 * _pi

            If linesList(2) Is Nothing Then

                center3X = (_vList(edgeList(2).v2 - 1).x + _vList(edgeList(2).twinHE.v2 - 1).x) / 2
                center3Y = (_vList(edgeList(2).v2 - 1).y + _vList(edgeList(2).twinHE.v2 - 1).y) / 2

                key3 = center3X.ToString("F10") & "|" & center3Y.ToString("F10")

                If lineDict.ContainsKey(key3) Then

                    retrievedLine3 = lineDict(key3)

                    line3P1 = retrievedLine3(retrievedLine3.Count - 1)
                    line3P2 = retrievedLine3(retrievedLine3.Count - 2)

                    do3 = False

                Else
                    Return Nothing
                End If

            Else

                If linesList(2).Count > 1 Then

                    retrievedLine3 = linesList(2)

                    line3P1 = retrievedLine3(0)
                    line3P2 = retrievedLine3(1)

                    do3 = True

                Else
                    Return Nothing
                End If

            End If

            slope3 = Math.Atan2(line3P2.y - line3P1.y, line3P2.x - line3P1.x)
            If slope3 < 0 Then slope3 = slope3 + 2 * _pi

            Dim iPoint As clsPoint

            ' Two directions are opposite when their slopes differ by about _pi. For example,
            ' slope1 = 0.2 and slope2 = 0.2 + _pi give Abs(Abs(-_pi) - _pi) = 0. The pairs are
            ' tried in the order 1–2, 2–3, 3–1, and the first match wins. The match is intersected
            ' with the line through the third polyline's P2 and P1.
            If Math.Abs(Math.Abs(slope1 - slope2) - _pi) < epsilon Then

                iPoint = lineIntersection(line1P2, line2P2, line3P2, line3P1)

                ' Each polyline of the matched pair loses its P1 point only if more than two
                ' points remain. The dictionary entry is removed and re-added under the same key,
                ' or the linesList slot is reassigned.
                If retrievedLine1.Count > 2 Then
                    If do1 Then
                        retrievedLine1.RemoveAt(0)
                        linesList(0) = retrievedLine1
                    Else
                        retrievedLine1.RemoveAt(retrievedLine1.Count - 1)
                        lineDict.Remove(key1)
                        lineDict.Add(key1, retrievedLine1)
                    End If
                End If

                If retrievedLine2.Count > 2 Then
                    If do2 Then
                        retrievedLine2.RemoveAt(0)
                        linesList(1) = retrievedLine2
                    Else
                        retrievedLine2.RemoveAt(retrievedLine2.Count - 1)
                        lineDict.Remove(key2)
                        lineDict.Add(key2, retrievedLine2)
                    End If
                End If

            ElseIf Math.Abs(Math.Abs(slope2 - slope3) - _pi) < epsilon Then

                iPoint = lineIntersection(line2P2, line3P2, line1P2, line1P1)

                If retrievedLine2.Count > 2 Then
                    If do2 Then
                        retrievedLine2.RemoveAt(0)
                        linesList(1) = retrievedLine2
                    Else
                        retrievedLine2.RemoveAt(retrievedLine2.Count - 1)
                        lineDict.Remove(key2)
                        lineDict.Add(key2, retrievedLine2)
                    End If
                End If

                If retrievedLine3.Count > 2 Then
                    If do3 Then
                        retrievedLine3.RemoveAt(0)
                        linesList(2) = retrievedLine3
                    Else
                        retrievedLine3.RemoveAt(retrievedLine3.Count - 1)
                        lineDict.Remove(key3)
                        lineDict.Add(key3, retrievedLine3)
                    End If
                End If

            ElseIf Math.Abs(Math.Abs(slope3 - slope1) - _pi) < epsilon Then

                iPoint = lineIntersection(line3P2, line1P2, line2P2, line2P1)

                If retrievedLine1.Count > 2 Then
                    If do1 Then
                        retrievedLine1.RemoveAt(0)
                        linesList(0) = retrievedLine1
                    Else
                        retrievedLine1.RemoveAt(retrievedLine1.Count - 1)
                        lineDict.Remove(key1)
                        lineDict.Add(key1, retrievedLine1)
                    End If
                End If

                If retrievedLine3.Count > 2 Then
                    If do3 Then
                        retrievedLine3.RemoveAt(0)
                        linesList(2) = retrievedLine3
                    Else
                        retrievedLine3.RemoveAt(retrievedLine3.Count - 1)
                        lineDict.Remove(key3)
                        lineDict.Add(key3, retrievedLine3)
                    End If
                End If

            Else
                ' No pair lies within epsilon of opposite, for example three directions spread
                ' evenly, so no through-line exists and nothing is trimmed.
                Return Nothing
            End If

            Return iPoint

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Picks where a polyline should start on curEdge's triangle by extending its first segment
    ''' backward. The candidates are curEdge's midpoint, its head vertex, and the midpoint of
    ''' curEdge.nextHE. Their directions from pntList(0) are compared with the direction from
    ''' pntList(1) to pntList(0), and the closest wins; ties go to the earlier candidate in that
    ''' order. Only x and y are set, and z stays 0. Fewer than two points, or a missing twin, makes
    ''' the catch return Nothing.
    ''' </summary>
    Private Function findStartPoint(ByRef curEdge As clsHEdge, ByRef pntList As List(Of clsPoint)) As clsPoint

        Dim startPoint As New clsPoint(0, 0, 0)

        Try

            Dim centerPointX As Double
            Dim centerPointY As Double
            Dim c1PointX As Double
            Dim c1PointY As Double
            Dim c2PointX As Double
            Dim c2PointY As Double
            Dim edgePoint As clsPoint
            Dim slope0 As Double
            Dim slope1 As Double
            Dim slope2 As Double
            Dim tmpSlope As Double
            Dim edgeX As Double
            Dim edgeY As Double
            Dim difference As Double

            centerPointX = (_vList(curEdge.v2 - 1).x + _vList(curEdge.twinHE.v2 - 1).x) / 2
            centerPointY = (_vList(curEdge.v2 - 1).y + _vList(curEdge.twinHE.v2 - 1).y) / 2
            c1PointX = _vList(curEdge.v2 - 1).x
            c1PointY = _vList(curEdge.v2 - 1).y
            c2PointX = (_vList(curEdge.nextHE.v2 - 1).x + _vList(curEdge.nextHE.twinHE.v2 - 1).x) / 2
            c2PointY = (_vList(curEdge.nextHE.v2 - 1).y + _vList(curEdge.nextHE.twinHE.v2 - 1).y) / 2
            edgePoint = pntList(0)

            slope0 = Math.Atan2(centerPointY - edgePoint.y, centerPointX - edgePoint.x)
            If slope0 < 0 Then slope0 = slope0 + (2 * _pi)
            slope1 = Math.Atan2(c1PointY - edgePoint.y, c1PointX - edgePoint.x)
            If slope1 < 0 Then slope1 = slope1 + (2 * _pi)
            slope2 = Math.Atan2(c2PointY - edgePoint.y, c2PointX - edgePoint.x)
            If slope2 < 0 Then slope2 = slope2 + (2 * _pi)
            edgeX = pntList(1).x
            edgeY = pntList(1).y
            tmpSlope = Math.Atan2(edgePoint.y - edgeY, edgePoint.x - edgeX)
            If tmpSlope < 0 Then tmpSlope = tmpSlope + (2 * _pi)
            ' Differences are plain absolute values with no wrap at 2*_pi, so slopes of 0.1 and
            ' 6.2 count as 6.1 apart.
            difference = Math.Abs(tmpSlope - slope0)

            ' Example: with tmpSlope = 1.0 and candidate slopes 1.3, 0.9 and 2.0, the differences
            ' are 0.3, 0.1 and 1.0, so the head vertex is chosen.
            If Math.Abs(tmpSlope - slope1) < difference Then

                difference = Math.Abs(tmpSlope - slope1)

                If Math.Abs(tmpSlope - slope2) < difference Then
                    startPoint.x = c2PointX
                    startPoint.y = c2PointY

                Else
                    startPoint.x = c1PointX
                    startPoint.y = c1PointY

                End If
            Else

                If Math.Abs(tmpSlope - slope2) < difference Then
                    startPoint.x = c2PointX
                    startPoint.y = c2PointY

                Else
                    startPoint.x = centerPointX
                    startPoint.y = centerPointY

                End If

            End If

            Return startPoint

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Mirrors findStartPoint at the other end of the polyline. It measures from the last point and
    ''' compares with the direction from the second-to-last point to the last, so the choice extends
    ''' the final segment forward. Candidates, ties and the Nothing on failure are the same.
    ''' </summary>
    Private Function findEndPoint(ByRef curEdge As clsHEdge, ByRef pntList As List(Of clsPoint)) As clsPoint

        Dim endPoint As New clsPoint(0, 0, 0)

        Try

            Dim centerPointX As Double
            Dim centerPointY As Double
            Dim c1PointX As Double
            Dim c1PointY As Double
            Dim c2PointX As Double
            Dim c2PointY As Double
            Dim edgePoint As clsPoint
            Dim slope0 As Double
            Dim slope1 As Double
            Dim slope2 As Double
            Dim tmpSlope As Double
            Dim edgeX As Double
            Dim edgeY As Double
            Dim difference As Double

            centerPointX = (_vList(curEdge.v2 - 1).x + _vList(curEdge.twinHE.v2 - 1).x) / 2
            centerPointY = (_vList(curEdge.v2 - 1).y + _vList(curEdge.twinHE.v2 - 1).y) / 2
            c1PointX = _vList(curEdge.v2 - 1).x
            c1PointY = _vList(curEdge.v2 - 1).y
            c2PointX = (_vList(curEdge.nextHE.v2 - 1).x + _vList(curEdge.nextHE.twinHE.v2 - 1).x) / 2
            c2PointY = (_vList(curEdge.nextHE.v2 - 1).y + _vList(curEdge.nextHE.twinHE.v2 - 1).y) / 2
            edgePoint = pntList(pntList.Count - 1)
            slope0 = Math.Atan2(centerPointY - edgePoint.y, centerPointX - edgePoint.x)
            If slope0 < 0 Then slope0 = slope0 + (2 * _pi)
            slope1 = Math.Atan2(c1PointY - edgePoint.y, c1PointX - edgePoint.x)
            If slope1 < 0 Then slope1 = slope1 + (2 * _pi)
            slope2 = Math.Atan2(c2PointY - edgePoint.y, c2PointX - edgePoint.x)
            If slope2 < 0 Then slope2 = slope2 + (2 * _pi)
            edgeX = pntList(pntList.Count - 2).x
            edgeY = pntList(pntList.Count - 2).y
            tmpSlope = Math.Atan2(edgePoint.y - edgeY, edgePoint.x - edgeX)
            If tmpSlope < 0 Then tmpSlope = tmpSlope + (2 * _pi)
            difference = Math.Abs(tmpSlope - slope0)

            If Math.Abs(tmpSlope - slope1) < difference Then

                difference = Math.Abs(tmpSlope - slope1)

                If Math.Abs(tmpSlope - slope2) < difference Then
                    endPoint.x = c2PointX
                    endPoint.y = c2PointY

                Else
                    endPoint.x = c1PointX
                    endPoint.y = c1PointY

                End If
            Else

                If Math.Abs(tmpSlope - slope2) < difference Then
                    endPoint.x = c2PointX
                    endPoint.y = c2PointY

                Else
                    endPoint.x = centerPointX
                    endPoint.y = centerPointY

                End If

            End If

            Return endPoint

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sums the planar lengths of consecutive segments, ignoring z. For example, (0,0), (3,4),
    ''' (3,10) gives 5 + 6 = 11. Empty and single-point lists give 0 because the loop never runs.
    ''' </summary>
    Private Function calcPntlistLength(ByRef pntList As List(Of clsPoint)) As Double

        Dim pntListLenth As Double = 0

        Try

            Dim x1 As Double
            Dim y1 As Double
            Dim x2 As Double
            Dim y2 As Double

            For i As Integer = 1 To pntList.Count - 1
                x1 = pntList(i - 1).x
                y1 = pntList(i - 1).y
                x2 = pntList(i).x
                y2 = pntList(i).y
                pntListLenth = pntListLenth + Math.Sqrt(((x2 - x1) * (x2 - x1)) + (((y2 - y1) * (y2 - y1))))
            Next

            Return pntListLenth

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' xa is the tail of edge (the head of the third half-edge in its cycle) and xb is its head.
    ''' The result is the cross product (A − P) × (B − P). With tail (0,0) and head (1,0), the point
    ''' (0.5,1) gives 0.5 − (−0.5) = 1, the point (0.5,−1) gives −1, and any point on the line gives
    ''' 0.
    ''' </summary>
    Private Function RightOf(ByRef edge As clsHEdge, ByRef x As Double, ByRef y As Double) As Double
        Dim xa As Integer
        Dim xb As Integer
        Dim term1 As Double
        Dim term2 As Double

        'Returns something > 0 if x,y is to the right of edge,<0 if to the left,
        'and 0 if on line

        xa = edge.nextHE.nextHE.v2

        xb = edge.v2

        term1 = (_vList(xa - 1).x - x) * (_vList(xb - 1).y - y)

        term2 = (_vList(xa - 1).y - y) * (_vList(xb - 1).x - x)

        RightOf = term1 - term2

        If RightOf = 0 Then
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Computes the same cross product as RightOf. An exact Double zero is returned as it is. Any
    ''' other result is recomputed in Decimal and returned as a Double, so the sign comes from the
    ''' Decimal arithmetic.
    ''' </summary>
    Private Function RightOfDec(ByRef edge As clsHEdge, ByRef x As Double, ByRef y As Double) As Double
        Dim xa As Integer
        Dim xb As Integer
        Dim term1, res1 As Double
        Dim term2, res2 As Double
        Dim term3 As Decimal
        Dim term4 As Decimal

        'Returns something > 0 if x,y is to the right of edge,<0 if to the left,
        'and 0 if on line

        xa = edge.nextHE.nextHE.v2
        xb = edge.v2

        term1 = (_vList(xa - 1).x - x) * (_vList(xb - 1).y - y)
        term2 = (_vList(xa - 1).y - y) * (_vList(xb - 1).x - x)

        res1 = term1 - term2

        If res1 = 0 Then
            Return res1
        Else
            ' Each coordinate is converted with CDec before subtracting, so the differences and
            ' products are formed in Decimal. There is no catch here, so a conversion overflow
            ' reaches the caller's handler.
            term3 = (CDec(_vList(xa - 1).x) - CDec(x)) * (CDec(_vList(xb - 1).y) - CDec(y))
            term4 = (CDec(_vList(xa - 1).y) - CDec(y)) * (CDec(_vList(xb - 1).x) - CDec(x))

            res2 = term3 - term4

            Return res2
        End If


    End Function

    ''' <summary>
    ''' Compares a point with an axis-aligned value chosen by edge: 0 means x &gt; edgeValue, 1
    ''' means y &lt; edgeValue, 2 means x &lt; edgeValue and 3 means y &gt; edgeValue. Equality
    ''' gives False, and any other code leaves the default False.
    ''' </summary>
    Private Function pointRightOf(ByVal edge As Integer, ByVal edgeValue As Double, ByRef pPoint As clsPoint) As Boolean

        If edge = 0 Then

            pointRightOf = (pPoint.x > edgeValue)

        ElseIf edge = 1 Then

            pointRightOf = (pPoint.y < edgeValue)

        ElseIf edge = 2 Then

            pointRightOf = (pPoint.x < edgeValue)

        ElseIf edge = 3 Then

            pointRightOf = (pPoint.y > edgeValue)

        Else

        End If

    End Function

    ''' <summary>
    ''' Returns, as Object, what lies under (x, y). That is a clsVertex matching within _epsilon on
    ''' both axes, a clsHEdge whose segment holds the point, or the clsTriangle containing it. After
    ''' an exception it logs and returns the integer 1000099, so callers must check the result's
    ''' type. The walk starts from the nearest of a hull edge, _lastTriangle and some random
    ''' vertices.
    ''' </summary>
    Private Function locatePoint(ByVal x As Double, ByVal y As Double)

        Dim saveBoth As Boolean
        Dim potentialTriangle As clsTriangle
        Dim rightOfRes As Boolean
        Dim startTriangle As clsTriangle
        Dim distance As Double
        Dim curE As clsHEdge
        Dim nextE As clsHEdge
        Dim startE As clsHEdge
        Dim lastE As clsHEdge
        Dim E3 As clsHEdge
        Dim initialDist As Double
        Dim nextDist As Double
        Dim rand As System.Random
        Dim curV As clsVertex
        Dim v1 As clsVertex
        Dim v2 As clsVertex
        Dim randNumber As Integer
        Dim counter As Integer
        Dim RightOfa As Double
        Dim RightOfb As Double

        Try

            'Get an edge from a random vertex, and then move down the first edge
            'to the left vertex in the triangle enclosing the bottom left corner
            'of the x,y grid element. First make sure that there is an edge, by
            'finding one from a vertex (any vertex), if necessary

            curE = _vList(0).he

            ' Each step moves to another half-edge ending at the same head vertex. The loop stops
            ' at one without a twin, so the fallback start lies on the hull.
            Do Until curE.twinHE Is Nothing

                curE = curE.twinHE.nextHE.nextHE

            Loop

            'Define how random the search for a triangle nearby the actual location
            'will be - we will find the nearest from sqrt(_tList.count / Factor)
            'nodes


            If _tList.Count < 100 Then
                ' Below 100 triangles, random sampling is off. Otherwise _samples rises until
                ' _samples³ · _sampleFactor · 32 reaches the triangle count. With _sampleFactor =
                ' 1 and 1000 triangles, 3 gives 864 and 4 gives 2048, so 4 samples are drawn when
                ' starting from 0.
                _samples = 0
            Else
                Do While _samples * _samples * _samples * _sampleFactor * 32 < _tList.Count
                    _samples = _samples + 1
                Loop

            End If

            'Find the distance to our first node

            initialDist = ((x - _vList(curE.v2 - 1).x) * (x - _vList(curE.v2 - 1).x)) + ((y - _vList(curE.v2 - 1).y) * (y - _vList(curE.v2 - 1).y))

            'See if the last triangle is closer, and if so begin the search there

            If Not _lastTriangle Is Nothing Then
                ' Distances are squared and measured to the head of _lastTriangle.he. The nearer
                ' start wins.
                distance = ((x - _vList(_lastTriangle.he.v2 - 1).x) * (x - _vList(_lastTriangle.he.v2 - 1).x)) + ((y - _vList(_lastTriangle.he.v2 - 1).y) * (y - _vList(_lastTriangle.he.v2 - 1).y))

                If distance < initialDist Then
                    initialDist = distance
                    curE = _lastTriangle.he
                End If
            End If

            'Find a close point by simply get some random numbers and then keep the closest
            'point found.

            rand = New System.Random()

            For counter = 0 To _samples - 1

                ' rand.Next(4, Count) draws indices 4 through Count − 1, which are used directly
                ' as 0-based positions. The chosen vertex's he ends at that vertex and becomes the
                ' start edge.
                randNumber = rand.Next(4, _vList.Count)
                distance = ((x - _vList(randNumber).x) * (x - _vList(randNumber).x)) + ((y - _vList(randNumber).y) * (y - _vList(randNumber).y))

                If distance < initialDist Then
                    initialDist = distance
                    curE = _vList(randNumber).he
                End If

            Next

            'Now we have a starting point, see if that edge is in our triangle.
            'If not, move us closer in.


            'Assure that the vertices we pass in are to left and right of the line.
            'If the point is on one of these 2 vertices then return that.
            'If the point is not on an extension of this line, then move us into
            'the triangle we are left of.

            v2 = _vList(curE.nextHE.nextHE.v2 - 1)

            ' v2 is the start edge's tail and v1 is its head.
            v1 = _vList(curE.v2 - 1)

            If Math.Abs(v2.x - x) < _epsilon And Math.Abs(v2.y - y) < _epsilon Then

                'If we just find a vertex, we might as well return that
                locatePoint = v2
                Exit Function

            ElseIf Math.Abs(v1.x - x) < _epsilon And Math.Abs(v1.y - y) < _epsilon Then

                'If we just find a vertex, we might as well return that
                locatePoint = v1
                Exit Function

            Else

                ' A positive result swaps curE for its twin, so the point never lies on the
                ' positive side of the start edge.
                RightOfa = RightOfDec(curE, x, y)

                If RightOfa = 0 Then

                    'So the point we care about lies on the same line as our test line.
                    'Now we are going to test whether our point is within the boundaries
                    'of the line segment w/ endpoints v2 and v1.
                    If ((v2.x < x) = (x < v1.x)) And ((v2.y < y) = (y < v1.y)) Then

                        ' The point lies within the segment, so the half-edge is returned instead
                        ' of a triangle.
                        locatePoint = curE
                        Exit Function

                    End If

                ElseIf RightOfa > 0 Then

                    curE = curE.twinHE

                End If

            End If

            'Otherwise we are somewhere else and must search for the triangle containing
            'the point. Loop until we find it.

            startE = curE

            startTriangle = Nothing

            saveBoth = False

            'Again, loop until we find it
            Do

                'Define three vertices for the current triangle

                v2 = _vList(startE.nextHE.nextHE.v2 - 1)

                ' v1 is startE's head, curV is the third corner (the head of startE.nextHE), and
                ' v2 is startE's tail.
                v1 = _vList(startE.v2 - 1)

                curV = _vList(startE.nextHE.v2 - 1)

                If Math.Abs(curV.x - x) < _epsilon And Math.Abs(curV.y - y) < _epsilon Then

                    'If we just find a vertex, we might as well return that
                    locatePoint = curV
                    Exit Function

                Else

                    ' Order of priority - assure that the one to the right is in rightOfa, the
                    ' one to the left is in rightOFb, and the top one is in v2

                    ' Get right side edge criteria

                    RightOfa = RightOfDec(startE.nextHE, x, y)

                    ' Get left side edge criteria

                    RightOfb = RightOfDec(startE.nextHE.nextHE, x, y)

                    ' Assign priorities

                    If RightOfa = 0 Then

                        ' Per axis, (a < x) = (x < b) holds when x lies strictly between a and b
                        ' in either order, or when a = b = x. With a = 0 and b = 4 it holds for x
                        ' = 1 but not for x = 4 or 5.
                        If ((v1.x < x) = (x < curV.x)) And ((v1.y < y) = (y < curV.y)) Then

                            locatePoint = startE.nextHE
                            Exit Function

                        End If

                    ElseIf RightOfb = 0 Then

                        If ((curV.x < x) = (x < v2.x)) And ((curV.y < y) = (y < v2.y)) Then

                            locatePoint = startE.nextHE.nextHE
                            Exit Function

                        End If

                    End If

                    ' Side a is v1→curV and side b is curV→v2. If only a is positive, the walk
                    ' crosses a; if only b is positive, it crosses b. If both are positive, the
                    ' sign of (curV − P)·(v1 − v2) decides. If neither is positive, startE's
                    ' triangle holds the point. After a crossing, startE is the twin of the side
                    ' just crossed, so the next triangle tests its other two sides.
                    If RightOfa > 0 Then

                        If RightOfb > 0 Then

                            ' Example: curV − P = (1,0) and v1 − v2 = (2,1) give a dot product of
                            ' 2 > 0, so side a is crossed.
                            rightOfRes = ((curV.x - x) * (v1.x - v2.x) + (curV.y - y) * (v1.y - v2.y) > 0)

                        Else

                            rightOfRes = True

                        End If

                    ElseIf RightOfb > 0 Then

                        rightOfRes = False

                    Else

                        saveBoth = True
                        potentialTriangle = startE.triangle

                    End If

                    ' Now depending on where we should go handle it.

                    If rightOfRes Then

                        ' A hull side has no twin, so startE becomes Nothing and the next read
                        ' throws into the catch.
                        startE = startE.nextHE.twinHE

                    Else

                        startE = startE.nextHE.nextHE.twinHE

                    End If

                End If

            Loop Until saveBoth

            ' The loop only exits after potentialTriangle has been set.
            locatePoint = potentialTriangle
            Exit Function

        Catch ex As Exception

            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "locatePoint", False)
            locatePoint = 1000099
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' Computes the 3×3 determinant with rows (dx, dy, dx² + dy²) taken relative to pd, expanded
    ''' along its third column. Example: a = (0,0), b = (1,0), c = (0,1) and d = (0.25,0.25) give
    ''' m13 = 0.125, m23 = m33 = 0.625, m41 = 0.5, m42 = −0.25 and m43 = 0.25. The answer is 0.0625
    ''' + 0.15625 + 0.15625 = 0.375 &gt; 0. After an exception the Double default 0 is returned.
    ''' </summary>
    Private Function inCircle(ByRef pa As clsVertex, ByRef pb As clsVertex, ByRef pc As clsVertex, ByRef pd As clsVertex) As Double

        '>0 if d is inside the circumcircle formed by a,b,c
        'If a,b,c not counter clockwise, sign of answer gets flipped.
        'a,b,c must be in counter clockwise order

        Dim m11, m12, m13, m21, m22, m23, m31, m32, m33 As Double
        Dim m41, m42, m43, m44 As Double
        Dim answer As Double

        Try

            m11 = pa.x - pd.x

            m12 = pa.y - pd.y

            m21 = pb.x - pd.x

            m22 = pb.y - pd.y

            m31 = pc.x - pd.x

            m32 = pc.y - pd.y

            m13 = m11 * m11 + m12 * m12

            m23 = m21 * m21 + m22 * m22

            m33 = m31 * m31 + m32 * m32

            m41 = m21 * m32 - m31 * m22

            m42 = m11 * m32 - m31 * m12

            m43 = m11 * m22 - m21 * m12

            answer = m13 * m41 - m23 * m42 + m33 * m43

            Return answer

        Catch ex As Exception

            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "inCircle", False)
            'No need to return a value - should not fire anyway.

        End Try

    End Function

    ''' <summary>
    ''' Computes the same determinant as inCircle, with inputs converted through New Decimal. Any
    ''' exception returns 0, which insertEdgeVertex's "&lt; 0" test treats as no flip.
    ''' </summary>
    Private Function inCircleDec(ByRef pa As clsVertex, ByRef pb As clsVertex, ByRef pc As clsVertex, ByRef pd As clsVertex) As Double

        '>0 if d is inside the circumcircle formed by a,b,c
        'If a,b,c not counter clockwise, sign of answer gets flipped.
        'a,b,c must be in counter clockwise order

        Dim m11, m12, m13, m21, m22, m23, m31, m32, m33 As Decimal
        Dim m41, m42, m43 As Decimal
        Dim thresh As Decimal
        Dim answer As Double

        Try

            m11 = New Decimal(pa.x) - New Decimal(pd.x)

            m12 = New Decimal(pa.y) - New Decimal(pd.y)

            m21 = New Decimal(pb.x) - New Decimal(pd.x)

            m22 = New Decimal(pb.y) - New Decimal(pd.y)

            m31 = New Decimal(pc.x) - New Decimal(pd.x)

            m32 = New Decimal(pc.y) - New Decimal(pd.y)

            m13 = (m11 * m11) + (m12 * m12)

            m23 = (m21 * m21) + (m22 * m22)

            m33 = (m31 * m31) + (m32 * m32)

            m41 = m21 * m32 - m31 * m22

            m42 = m11 * m32 - m31 * m12

            m43 = m11 * m22 - m21 * m12

            'Scale the nums to keep the numbers from getting too big when squared - prevents overflow
            thresh = Math.Min(Math.Min(m13, m23), m33)
            ' Dividing the three squared-length terms by the same positive thresh divides the
            ' whole answer by thresh and leaves its sign unchanged. For example, m13 = 4, m23 = 9
            ' and m33 = 16 scale to 1, 2.25 and 4. Scaling only happens when the smallest term
            ' exceeds 1.
            If thresh > 1 Then
                m13 = m13 / thresh
                m23 = m23 / thresh
                m33 = m33 / thresh
            End If

            ' Only the sign matters to callers, so converting back to Double keeps the decision
            ' that was made in Decimal.
            answer = Convert.ToDouble((m13 * m41) - (m23 * m42) + (m33 * m43))

            Return answer

        Catch ex As Exception

            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "inCircle", False)
            Return 0

        End Try

    End Function

#End Region

End Class
