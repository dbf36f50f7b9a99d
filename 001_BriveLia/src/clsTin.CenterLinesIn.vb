Option Explicit On

Imports System.IO

Partial Public Class clsTin
    Public Function wCenterLinesIn(ByVal outFileName As String, _
                                   ByVal minWidth As Double, _
                                   ByVal maxWidth As Double, _
                                   ByRef frmProg As frmRun) As Integer

        'Processes the Thiessen polygons resulting from the interior line segments
        '   of the original triangulation into medial axes (centerlines) of the area
        '   covered by those Thiessen polygons.
        'These centerlines are not simplified, but some final trimming is done to
        '   lessen their length. This trimming causes the centerlines of objects
        '   such as ditches, which are highly enclosed by 'wall-like' triangles to
        '   have lengths similar to the width of the objects at certain locations.
        '   (e.g. centerlines for relatively consistent-width ditches will occur
        '   at various tributary ditch intersections with the main ditch.)

        Dim x2 As Double
        Dim y2 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim intI As Integer
        Dim dl As Double
        Dim index As String
        Dim dict As Dictionary(Of String, List(Of clsPoint))
        Dim center As List(Of clsPoint)
        Dim LineStart As clsPoint
        Dim LineEnd As clsPoint
        Dim pt1 As clsPoint
        Dim isCenter As List(Of Boolean)
        Dim cpt As List(Of clsPoint)
        Dim ptList As List(Of List(Of clsPoint))
        Dim he0 As clsHEdge
        Dim maxLength As Double

        Dim newIntersection As Boolean
        Dim lineFinished As Boolean
        Dim sumX As Double
        Dim sumY As Double
        Dim sx As Double
        Dim sy As Double

        Dim n As Integer
        Dim o As Integer
        Dim t0 As clsTriangle
        Dim he1 As clsHEdge
        Dim he2 As clsHEdge
        Dim lineEndPt As clsPoint
        Dim lineEndPtX As clsPoint
        Dim lineEndV As clsVertex
        Dim lineEndHE1 As clsHEdge

        ' FileMode.Create replaces any existing file. After a cancel, the file keeps whatever
        ' records were already written.
        Dim writer As BinaryWriter = New BinaryWriter(File.Open(outFileName, FileMode.Create))
        Dim success2 As Boolean = False
        Dim cnt As Integer
        Dim searchDist As Double = 0
        cnt = 0
        Dim showProgress As Boolean = False
        Try
            If Not (frmProg Is Nothing) Then showProgress = True

            ' When frmProg is Nothing, the run has no progress display and no cancellation checks.
            If showProgress Then
                frmProg.initStep("Creating Centerlines - step 1 of 5", "Processing", 1, 5, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            ' inDA must start at 0, because 0 means unvisited to both the flood fill and step 2.
            ' Values left from a previous run would otherwise carry over.
            For n = 0 To _tList.Count - 1
                _tList(n).inDA = 0
            Next

            'Change any edge type 2 to 0 if the triangle's vertices are  constrained.
            Dim cnt3 As Integer = 0
            ' Only triangles with no vertex among the first eight entries of _vList are considered
            ' here. The same test excludes triangles at every later step.
            For o = 0 To _tList.Count - 1
                If _tList(o).he.v2 > 8 And _
                        _tList(o).he.nextHE.v2 > 8 And _
                        _tList(o).he.nextHE.nextHE.v2 > 8 Then
                    t0 = _tList(o)
                    ' An edge is cleared only when both half-edges are type 2. Both are cleared
                    ' together so that later checks read the same type from either side.
                    If t0.he.edgeType = 2 And t0.he.twinHE.edgeType = 2 Then
                        t0.he.edgeType = 0
                        t0.he.twinHE.edgeType = 0
                        cnt3 += 1
                    End If
                    If t0.he.nextHE.edgeType = 2 And t0.he.nextHE.twinHE.edgeType = 2 Then
                        t0.he.nextHE.edgeType = 0
                        t0.he.nextHE.twinHE.edgeType = 0
                        cnt3 += 1
                    End If
                    If t0.he.nextHE.nextHE.edgeType = 2 And t0.he.nextHE.nextHE.twinHE.edgeType = 2 Then
                        t0.he.nextHE.nextHE.edgeType = 0
                        t0.he.nextHE.nextHE.twinHE.edgeType = 0
                        cnt3 += 1
                    End If
                End If
            Next

            'Find all constrained edge segments (esp. those representing the flow
            '   courses, modeled as partial lakes) and adjacent triangles. Then 
            '   process all adjacent triangles (radiating outwards) to find all 
            '   triangles that have a vertex on a constrained edge.
            Dim s As New List(Of clsTriangle)
            Dim k1 As Integer
            Dim ha As Integer
            Dim t As clsTriangle
            Dim t2 As clsTriangle
            ' This requires _vList to have at least two entries and _vList(1).he to be set.
            Dim v As clsVertex = _vList(1)
            t = v.he.triangle
            s.Add(t)
            t.inDA = -1
            ' This is a breadth-first flood fill starting from the triangle of _vList(1). Each
            ' triangle is set to -1 when it is enqueued, so it is queued at most once. The fill
            ' crosses only type 0 edges and does not enter any triangle that has a type 2 edge.
            ' The seed triangle is marked -1 whatever its edges are.
            Do While s.Count > 0
                ' The Nothing test is a separate If because VB And evaluates both operands.
                ' Merging it into the next condition would read edgeType through a Nothing
                ' reference.
                If t.he.twinHE IsNot Nothing Then
                    If t.he.twinHE.edgeType = 0 And t.he.twinHE.triangle.inDA = 0 Then
                        t2 = t.he.twinHE.triangle
                        If t2.he.edgeType = 2 Or t2.he.nextHE.edgeType = 2 Or t2.he.nextHE.nextHE.edgeType = 2 Then
                            'Skip
                        Else
                            t.he.twinHE.triangle.inDA = -1
                            s.Add(t.he.twinHE.triangle)
                        End If
                    End If
                End If
                If t.he.nextHE.twinHE IsNot Nothing Then
                    If t.he.nextHE.twinHE.edgeType = 0 And t.he.nextHE.twinHE.triangle.inDA = 0 Then
                        t2 = t.he.nextHE.twinHE.triangle
                        If t2.he.edgeType = 2 Or t2.he.nextHE.edgeType = 2 Or t2.he.nextHE.nextHE.edgeType = 2 Then
                            'Skip
                        Else
                            t.he.nextHE.twinHE.triangle.inDA = -1
                            s.Add(t.he.nextHE.twinHE.triangle)
                        End If
                    End If
                End If
                If t.he.nextHE.nextHE.twinHE IsNot Nothing Then
                    If t.he.nextHE.nextHE.twinHE.edgeType = 0 And t.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                        t2 = t.he.nextHE.nextHE.twinHE.triangle
                        If t2.he.edgeType = 2 Or t2.he.nextHE.edgeType = 2 Or t2.he.nextHE.nextHE.edgeType = 2 Then
                            'Skip
                        Else
                            t.he.nextHE.nextHE.twinHE.triangle.inDA = -1
                            s.Add(t.he.nextHE.nextHE.twinHE.triangle)
                        End If
                    End If
                End If
                ' The front triangle has been fully expanded. Removing it and taking the new front
                ' keeps s first-in, first-out.
                s.RemoveAt(0)
                If s.Count > 0 Then t = s.Item(0)
            Loop

            ' Outside the flooded region, a triangle with any edge type above 0 is set to 1 so it
            ' will be processed. The exception is a triangle whose three edges are all type 2; it
            ' is set to -1 and excluded.
            For k1 = 0 To _tList.Count - 1
                If tList(k1).inDA <> -1 Then
                    If tList(k1).he.edgeType > 0 Or _
                        tList(k1).he.nextHE.edgeType > 0 Or _
                        tList(k1).he.nextHE.nextHE.edgeType > 0 Then
                        'One of the triangle's edges is constrained because it has 
                        '   an edgeType greater than zero (0). 
                        'We do not want to calculate a centerline that terminates 
                        '   in mid-riverchannel.
                        'Triangles that are flaged as inDA = -1 (The -1 value 
                        '   indicates a triangle with constrained edges.) 
                        '   are NOT processed further.
                        t2 = _tList(k1)
                        'Do these triangle have one or two constrained edges?
                        'We only want to process triangles that have a
                        '   single constrained edge, not a double 
                        '   constrained edge like the centerline used to 
                        '   trim the flow courses. These are already 
                        '   flagged with possitive inDA values.
                        ha = 0
                        If t2.he.edgeType = 2 Then
                            ha += 1
                        End If
                        If t2.he.nextHE.edgeType = 2 Then
                            ha += 1
                        End If
                        If t2.he.nextHE.nextHE.edgeType = 2 Then
                            ha += 1
                        End If
                        If ha = 3 Then
                            _tList(k1).inDA = -1 'This is a boundry triangle created 
                            '   by the user probably to close a large local island.
                            '   It is constrained by an edge of type = 2 on all 
                            '   three of its edges.
                        Else
                            _tList(k1).inDA = 1  'This triangle has at least one 
                            '   edge constrained by a constraint line segment with
                            '   a edgeType value = 2.
                            'These triangles are processed. 
                        End If
                    End If
                End If
            Next

            Dim poly As Boolean
            Dim m1 As Integer
            Dim finished As Boolean
            Dim closeJct As Boolean
            Dim hedge0 As clsHEdge
            Dim hedge1 As clsHEdge
            Dim t1a As clsTriangle
            Dim he1a As clsHEdge
            Dim p1 As clsHEdge
            Dim pair As List(Of clsPoint)
            Dim value As List(Of clsPoint)
            Dim kvp As KeyValuePair(Of String, List(Of clsPoint))

            dict = New Dictionary(Of String, List(Of clsPoint))
            ptList = New List(Of List(Of clsPoint))
            isCenter = New List(Of Boolean)

            If showProgress Then
                ' Cancellation is checked only between steps. Returning here leaves the inDA
                ' values and edge types changed by earlier steps in place, because only the final
                ' pass restores them.
                If frmProg.cancelPressed = True Then
                    Call ET_WriteLogEntry("User interrupt", "wCenterLinesIn", False)
                    writer.Close()
                    Return 1000001
                Else
                    frmProg.updateProgress("Creating Centerlines - step 2 of 5", "", 2)
                End If
            End If

            Dim intI2 As Integer


            '3 Find the innermost triangles and create centerlines for them.
            For intI2 = 0 To _tList.Count - 1
                If _tList(intI2).he.v2 < 9 Or _
                            _tList(intI2).he.nextHE.v2 < 9 Or _
                            _tList(intI2).he.nextHE.nextHE.v2 < 9 Then
                    'Do nothing
                Else
                    ' Only triangles still at 0, reached neither by the flood fill nor by the
                    ' constrained-edge pass, are treated as junctions.
                    If _tList(intI2).inDA = 0 Then
                        'This triangle has not been processed, as part of an
                        '   outer contour, go ahead and process.
                        t1a = _tList(intI2)
                        t = t1a
                        Dim interList As New List(Of clsHEdge)
                        Dim processAsInterior As Boolean = False
                        Dim nhe1 As clsHEdge
                        Dim nhe2 As clsHEdge
                        Dim nhe3 As clsHEdge


                        ' The first edge, in the order he, nextHE, nextHE.nextHE, whose neighbour
                        ' is across a type 0 edge and already above 0 is passed to processInter.
                        ' If no edge qualifies, interList stays empty and the triangle is skipped.
                        ' processAsInterior is used only after this call, when the centre is chosen.
                        If t1a.he.twinHE.edgeType = 0 And t1a.he.twinHE.triangle.inDA > 0 Then
                            'Bypass the works
                            t1a.inDA = 1    'Flags as processed.
                            nhe1 = t1a.he
                            interList = processInter(nhe1, processAsInterior)
                        Else
                            If t1a.he.nextHE.twinHE.edgeType = 0 And t1a.he.nextHE.twinHE.triangle.inDA > 0 Then
                                'Bypass this triangle
                                t1a.inDA = 1
                                nhe2 = t1a.he.nextHE
                                interList = processInter(nhe2, processAsInterior)
                            Else
                                If t1a.he.nextHE.nextHE.twinHE.edgeType = 0 And t1a.he.nextHE.nextHE.twinHE.triangle.inDA > 0 Then
                                    'Bypass this triangle
                                    t1a.inDA = 1
                                    nhe3 = t1a.he.nextHE.nextHE
                                    interList = processInter(nhe3, processAsInterior)
                                End If
                            End If
                        End If

                        If Not (interList Is Nothing) Then
                            If interList.Count > 0 Then
                                'Process this edge's connected triangles
                                '3.a For each INTERIOR triangle edge, locate the midpoint.
                                '3.b if the edge has an interior edge neighbor (edge type = 0, assigned 
                                '   interior edges) with a triangle the has an inDA value of > 0, then
                                '   find the midpoint of the outside neighbor and draw a linesegment   
                                '   from these two selected edge midpoints (the midpoint of the present 
                                '   edge & the midpoint of the neighboring edge or the circumsenter of 
                                '   the neighboring triangle). Do not save these points or line segments.
                                '3.c If the there are interior edge neighbors (edge type = 0),
                                '   repeat as above.
                                'If a point is saved twice it is on a triangle edge that is 
                                '       constrained by the two sides of a linear feature.
                                '3.d If the interior neighbor's edge type = 2 (a constrained edge
                                '       deliniating the boundry of a linear feature such as a
                                '       river channel or something with an area), follow that 
                                '       interior edge's side away from the traingle being examined to
                                '       its next end, while saving the points along the way. 
                                '       At one end will be the triangle just fully examined, at 
                                '       the other end will be a boundry triangle that has two or
                                '       three constrained edges (with an edge type = 2).
                                Dim cntGood As Integer
                                Dim pnts As List(Of clsPoint)
                                ptList.Clear()
                                isCenter.Clear()
                                sx = 0
                                sy = 0
                                newIntersection = False
                                cntGood = 0
                                maxLength = 0

                                ' maxLength is the longest edge in interList. Below, it is the
                                ' minimum length a dead-end line must reach to be kept whole.
                                For intI = 0 To interList.Count - 1
                                    maxLength = Math.Max(maxLength, interList.Item(intI).edgeLength(_vList))
                                Next

                                For intI = 0 To interList.Count - 1
                                    he0 = interList.Item(intI)
                                    ' Vertex numbers stored in half-edges are 1-based, which is
                                    ' why 1 is subtracted when indexing _vList.
                                    x1 = (_vList(he0.v2 - 1).x + _vList(he0.twinHE.v2 - 1).x) / 2
                                    y1 = (_vList(he0.v2 - 1).y + _vList(he0.twinHE.v2 - 1).y) / 2
                                    ' Midpoints are keyed by their coordinates to ten decimal
                                    ' places. The midpoint is the two end vertices summed and
                                    ' halved, and Double addition is commutative, so the same edge
                                    ' seen from either triangle gives the same key. This is how a
                                    ' chain from one junction is matched to the next.
                                    index = x1.ToString("F10") + "|" + y1.ToString("F10")
                                    pnts = New List(Of clsPoint)
                                    LineStart = New clsPoint(x1, y1, 0)
                                    searchDist = 0
                                    lineFinished = False
                                    ' A key already in dict means an earlier junction's chain
                                    ' ended on this edge. Nothing is stored so that ptList and
                                    ' isCenter stay index-aligned with interList, which the
                                    ' joining loop below depends on.
                                    If Not dict.ContainsKey(index) Then
                                        pnts.Add(LineStart)
                                        newIntersection = False
                                        'Process this edge's connected triangles
                                        '3. Find the midpoint of each edge 
                                        hedge1 = he0
                                        ' Each pass crosses hedge1 into the neighbouring triangle.
                                        ' If that triangle has one type 0 edge and one type 2
                                        ' edge, the walk continues across the type 0 edge and the
                                        ' type 2 edge is set to 3. If both edges are type 2, it is
                                        ' a dead end: both are set to 1 and lineFinished becomes
                                        ' True. Any other case stops the walk with lineFinished
                                        ' False.
                                        Do While newIntersection = False
                                            '3.a For each INTERIOR triangle edge, locate the midpoint.
                                            '3.b if the edge has an interior edge neighbor (edge type = 0, assigned 
                                            '   interior edges) with a triangle the has an inDA value of > 0
                                            '3.b.1 Check twinHE.nextHE (1st side)
                                            '3.b.2 Check twinHE.nextHE.nextHE (2nd side)
                                            'Process first side
                                            'Look first for an interior edge
                                            If hedge1.twinHE.nextHE.edgeType = 0 And _
                                                    hedge1.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                'Detect a constrained triangle
                                                'This is a triangle with no
                                                '   interior vertex. 
                                                'We will flag it to be ignored in the 
                                                '   combining poygons code (done next)
                                                hedge1.twinHE.nextHE.nextHE.edgeType = 3
                                                hedge1 = hedge1.twinHE.nextHE
                                            Else
                                                If hedge1.twinHE.nextHE.nextHE.edgeType = 0 And _
                                                        hedge1.twinHE.nextHE.edgeType = 2 Then
                                                    'Detect a constrained triangle
                                                    'This is a triangle with no
                                                    '   interior vertex. 
                                                    'We will flag it to be ignored in the 
                                                    '   combining poygons code (done next)
                                                    hedge1.twinHE.nextHE.edgeType = 3
                                                    hedge1 = hedge1.twinHE.nextHE.nextHE
                                                Else
                                                    If hedge1.twinHE.nextHE.edgeType = 2 And _
                                                            hedge1.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                        'Detect a constrained triangle 
                                                        'This is a triangle with an
                                                        '   outer edge that follows a constraint line.
                                                        hedge1.twinHE.nextHE.edgeType = 1
                                                        ' Edges set to 1 are not among the types restored in
                                                        ' the final pass, so they remain 1 after this
                                                        ' function returns.
                                                        hedge1.twinHE.nextHE.nextHE.edgeType = 1
                                                        hedge1 = hedge1.twinHE.nextHE
                                                        lineFinished = True
                                                        newIntersection = True
                                                    Else
                                                        newIntersection = True
                                                    End If
                                                End If
                                            End If
                                            If newIntersection = False Then
                                                'Save midpoint information
                                                x2 = (_vList(hedge1.v2 - 1).x + _vList(hedge1.twinHE.v2 - 1).x) / 2
                                                y2 = (_vList(hedge1.v2 - 1).y + _vList(hedge1.twinHE.v2 - 1).y) / 2
                                                dl = Math.Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1))
                                                pnts.Add(New clsPoint(x2, y2, 0))
                                                x1 = x2  'The calculated concenter point is the new start.
                                                y1 = y2
                                                ' searchDist adds up the straight distances between
                                                ' consecutive points, so it is the polyline length
                                                ' measured from LineStart.
                                                searchDist += dl
                                            End If
                                            If lineFinished = True Then
                                                If pnts.Count > 1 Then
                                                    'Terminate at the centerpoint 
                                                    '   of the last triangle's edge.
                                                    LineEnd = findEndPoint(hedge1, pnts)
                                                    x2 = LineEnd.x
                                                    y2 = LineEnd.y
                                                Else
                                                    ' With only the start point, the line ends at vertex
                                                    ' hedge1.v2 instead of at a point from findEndPoint.
                                                    x2 = _vList(hedge1.v2 - 1).x
                                                    y2 = _vList(hedge1.v2 - 1).y
                                                    LineEnd = New clsPoint(x2, y2, 0)
                                                End If
                                                ' The dead-end triangle is marked 1, so later steps
                                                ' treat it as having inDA above 0.
                                                hedge1.triangle.inDA = 1
                                                dl = Math.Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1))
                                                pnts.Add(LineEnd)
                                                searchDist += dl
                                            End If
                                        Loop
                                        'Filter out lines that are too short
                                        If searchDist < maxLength And lineFinished = True Then
                                            'Likely on a crane-foot intersection
                                            pnts.Clear()
                                            pnts.Add(New clsPoint(x2, y2, 0))
                                            ptList.Add(pnts)
                                            isCenter.Add(True)
                                        Else
                                            If lineFinished = True Then
                                                ptList.Add(pnts)
                                                isCenter.Add(True)
                                                sx += LineStart.x
                                                sy += LineStart.y
                                                cntGood += 1
                                            Else
                                                'Line ends in the water
                                                ptList.Add(pnts)
                                                isCenter.Add(False)
                                                sx += LineStart.x
                                                sy += LineStart.y
                                                cntGood += 1
                                            End If
                                        End If
                                    Else
                                        sx += LineStart.x
                                        sy += LineStart.y
                                        cntGood += 1
                                        ptList.Add(Nothing) 'Nothing as a place holder
                                        isCenter.Add(False)
                                    End If
                                Next
                                ' By default the centre is the mean of the start midpoints counted
                                ' in cntGood. For example, (0,0), (4,0) and (2,3) give (2,1). When
                                ' one edge or none was counted, the midpoints of all interList
                                ' edges are averaged instead.
                                If processAsInterior And cntGood = 3 Then
                                    'A close branching in a ditch
                                    LineEndPt = findCenterTjunction(interList, ptList, dict)
                                    If LineEndPt Is Nothing Then
                                        If cntGood = 1 Then
                                            sx = 0
                                            sy = 0
                                            cntGood = 0
                                            For intI = 0 To interList.Count - 1
                                                hedge1 = interList.Item(intI)
                                                x1 = (_vList(hedge1.v2 - 1).x + _vList(hedge1.twinHE.v2 - 1).x) / 2
                                                y1 = (_vList(hedge1.v2 - 1).y + _vList(hedge1.twinHE.v2 - 1).y) / 2
                                                sx += x1
                                                sy += y1
                                                cntGood += 1
                                            Next
                                            sumX = sx / cntGood
                                            sumY = sy / cntGood
                                        Else
                                            sumX = sx / cntGood
                                            sumY = sy / cntGood
                                        End If
                                        LineEndPt = New clsPoint(sumX, sumY, 0)
                                    End If
                                Else
                                    If cntGood <= 1 Then
                                        sx = 0
                                        sy = 0
                                        cntGood = 0
                                        For intI = 0 To interList.Count - 1
                                            hedge1 = interList.Item(intI)
                                            x1 = (_vList(hedge1.v2 - 1).x + _vList(hedge1.twinHE.v2 - 1).x) / 2
                                            y1 = (_vList(hedge1.v2 - 1).y + _vList(hedge1.twinHE.v2 - 1).y) / 2
                                            sx += x1
                                            sy += y1
                                            cntGood += 1
                                        Next
                                        sumX = sx / cntGood
                                        sumY = sy / cntGood
                                    Else
                                        sumX = sx / cntGood
                                        sumY = sy / cntGood
                                    End If
                                    LineEndPt = New clsPoint(sumX, sumY, 0) 'The centerpoint
                                End If
                                ' ptList(intI), isCenter(intI) and interList(intI) all describe
                                ' the same edge. Adding or skipping an entry in any one of them
                                ' above would pair lines with the wrong edges here.
                                For intI = 0 To interList.Count - 1
                                    If ptList.Item(intI) Is Nothing Then
                                        hedge0 = interList.Item(intI)
                                        x1 = (_vList(hedge0.v2 - 1).x + _vList(hedge0.twinHE.v2 - 1).x) / 2
                                        y1 = (_vList(hedge0.v2 - 1).y + _vList(hedge0.twinHE.v2 - 1).y) / 2
                                        index = x1.ToString("F10") + "|" + y1.ToString("F10")
                                        'Add the centerpoint to the list
                                        If dict.ContainsKey(index) Then
                                            cpt = dict.Item(index)
                                            cpt.Add(LineEndPt)
                                            'Write only if the count of the polygon is > 1.
                                            Dim pnts0 As clsPoint
                                            If cpt.Count > 1 Then
                                                ' Each record is an Integer count followed by an x
                                                ' and a y Double for each point, then _dZero twice.
                                                ' The count is one more than the list length because
                                                ' of that trailing _dZero pair, so a three-point
                                                ' line writes 4, six coordinates, then the pair.
                                                writer.Write(cpt.Count + 1)
                                                For Each pnts0 In cpt
                                                    writer.Write(pnts0.x)
                                                    writer.Write(pnts0.y)
                                                Next
                                                writer.Write(_dZero)
                                                writer.Write(_dZero)
                                                cnt += 1
                                            End If
                                            ' The entry is removed whether or not it was written,
                                            ' so a midpoint is joined at most once.
                                            dict.Remove(index)
                                        End If
                                    Else
                                        If ptList.Item(intI).Count > 1 Then
                                            ' The junction centre goes first so that every stored
                                            ' line runs from the centre outward. After the insert,
                                            ' item 1 is the edge midpoint LineStart.
                                            ptList.Item(intI).Insert(0, LineEndPt)
                                            If isCenter(intI) = True Then
                                                Dim pi As clsPoint = ptList.Item(intI)(1)
                                                index = pi.x.ToString("F10") + "|" + pi.y.ToString("F10")
                                                If Not dict.ContainsKey(index) Then
                                                    dict.Add(index, ptList.Item(intI))
                                                Else
                                                    'This can happen when the O-2.5 (half distance)
                                                    '   trick is used.
                                                End If
                                            Else    '3.10b
                                                ' A chain that stopped at another junction is keyed
                                                ' by its last midpoint. When that junction is
                                                ' processed later it finds the key, appends its own
                                                ' centre, and writes the line once, from centre to
                                                ' centre.
                                                Dim pi As clsPoint = ptList.Item(intI)(ptList.Item(intI).Count - 1)
                                                index = pi.x.ToString("F10") + "|" + pi.y.ToString("F10")
                                                If Not dict.ContainsKey(index) Then
                                                    dict.Add(index, ptList.Item(intI))
                                                Else
                                                    'This can happen due to the 0-2.5 trick.
                                                End If
                                            End If
                                        Else            'List count = 1
                                            'These are edge midpoints whose triangles are 
                                            '   contained within another triangle.
                                            '   eg, they were processed by a lower step 
                                            '           number during processing, but they have 
                                            '           another edge touching them; therefore, 
                                            '           there are point interConnections.  
                                            Dim piy As clsPoint = ptList.Item(intI)(0)
                                            index = piy.x.ToString("F10") + "|" + piy.y.ToString("F10")
                                            'Add the centerpoint to the list
                                            If dict.ContainsKey(index) Then
                                                cpt = dict.Item(index)
                                                cpt.Add(LineEndPt)
                                                'Write only if the count of polygons > 1.
                                                Dim pnts0 As clsPoint
                                                If cpt.Count > 1 Then
                                                    writer.Write(cpt.Count + 1)
                                                    For Each pnts0 In cpt
                                                        writer.Write(pnts0.x)
                                                        writer.Write(pnts0.y)
                                                    Next
                                                    writer.Write(_dZero)
                                                    writer.Write(_dZero)
                                                    cnt += 1
                                                End If
                                                dict.Remove(index)
                                            Else
                                                'This is an orphan.        
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next

            'Write the incomplete centerlines to the output file
            For Each kvp In dict
                center = kvp.Value
                If Not (center Is Nothing) Then
                    If center.Count > 1 Then
                        writer.Write(center.Count + 1)
                        For Each pt1 In center
                            writer.Write(pt1.x)
                            writer.Write(pt1.y)
                        Next
                        writer.Write(_dZero)
                        writer.Write(_dZero)
                        cnt += 1
                    End If
                End If
            Next
            dict.Clear()
            ptList.Clear()


            If showProgress Then
                If frmProg.cancelPressed = True Then
                    Call ET_WriteLogEntry("User interrupt", "wCenterLinesIn", False)
                    writer.Close()
                    Return 1000001
                Else
                    frmProg.updateProgress("Creating Centerlines - step 3 of 5", "", 3)
                End If
            End If

            ' The edge types 3 and 1 set by the walks in step 2 remove those triangles from the
            ' edgeType = 2 counts below. As a result, triangles already crossed do not start
            ' corner or branch lines. This relies on the steps running in this order and on
            ' restoration happening only in the final pass.
            Dim count0 As Integer
            For n = 0 To _tList.Count - 1
                If _tList(n).he.v2 < 9 Or _
                        _tList(n).he.nextHE.v2 < 9 Or _
                        _tList(n).he.nextHE.nextHE.v2 < 9 Then
                    'Skip this triangle, it is formed by an interior constraining polygons
                Else
                    If _tList(n).inDA > 0 Then      'Was > 0
                        t0 = _tList(n)
                        count0 = 0
                        If t0.he.edgeType = 2 Then count0 += 1
                        If t0.he.nextHE.edgeType = 2 Then count0 += 1
                        If t0.he.nextHE.nextHE.edgeType = 2 Then count0 += 1
                        ' Exactly two type 2 edges. The line starts at vertex he1.nextHE.v2 and
                        ' leaves through he1, the edge found to be type 0.
                        If count0 = 2 Then
                            'Possibly a corner DA shape (like a Z or diverted river section or large
                            '   triangle shaped island or ....  )
                            lineEndV = Nothing
                            he1 = Nothing
                            If t0.he.edgeType = 0 Then
                                he1 = t0.he     'Has v1 not v2: ( t0.he )  30 oclock position relative the the triangle's center
                                lineEndV = _vList(he1.nextHE.v2 - 1)
                                lineEndHE1 = he1.nextHE 'Has v1 not v2:  (he1.nextHE)   90 oclock 
                                ' Setting both other edges to 1 removes this triangle from later
                                ' counts of type 2 edges, and these edges stay 1 after return.
                                he1.nextHE.edgeType = 1
                                he1.nextHE.nextHE.edgeType = 1
                            Else
                                If t0.he.nextHE.edgeType = 0 Then
                                    he1 = t0.he.nextHE
                                    lineEndV = _vList(he1.nextHE.v2 - 1)
                                    lineEndHE1 = he1.nextHE
                                    he1.nextHE.edgeType = 1
                                    he1.nextHE.nextHE.edgeType = 1
                                Else
                                    he1 = t0.he.nextHE.nextHE
                                    lineEndV = _vList(he1.nextHE.v2 - 1)
                                    lineEndHE1 = he1.nextHE
                                    he1.nextHE.edgeType = 1
                                    he1.nextHE.nextHE.edgeType = 1
                                End If
                            End If

                            If Not (he1 Is Nothing) Then
                                lineEndPtX = New clsPoint(lineEndV.x, lineEndV.y, 0)
                                lineEndPt = New clsPoint(lineEndV.x, lineEndV.y, 0)

                                index = lineEndPtX.x.ToString("F10") + "|" + lineEndPtX.y.ToString("F10")
                                If Not dict.ContainsKey(index) Then
                                    center = New List(Of clsPoint)
                                    center.Add(lineEndPtX)  'The start clickpoint (on the edge midpoint of the DA triangle)
                                    x2 = (_vList(he1.v2 - 1).x + _vList(he1.twinHE.v2 - 1).x) / 2
                                    y2 = (_vList(he1.v2 - 1).y + _vList(he1.twinHE.v2 - 1).y) / 2
                                    center.Add(New clsPoint(x2, y2, 0))
                                    poly = False
                                    finished = False
                                    ' This uses the same walk rule as step 2. It continues through
                                    ' triangles with one type 0 edge and one type 2 edge, marking
                                    ' the type 2 edge as 3. It stops at a dead end (finished) or
                                    ' at any other triangle.
                                    Do While poly = False
                                        If he1.twinHE.nextHE.edgeType = 0 And he1.twinHE.nextHE.nextHE.edgeType = 2 Then
                                            he1.twinHE.nextHE.nextHE.edgeType = 3   'Flag this triangle to be ignored in the combining polygons code until set back to 2.
                                            he1 = he1.twinHE.nextHE
                                        Else
                                            If he1.twinHE.nextHE.nextHE.edgeType = 0 And he1.twinHE.nextHE.edgeType = 2 Then
                                                he1.twinHE.nextHE.edgeType = 3  'Flag this triangle to be ignored in the combining polygons code until set back to 2.
                                                he1 = he1.twinHE.nextHE.nextHE
                                            Else
                                                If he1.twinHE.nextHE.edgeType = 2 And he1.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                    'Stop processing, at the edge of the water, when
                                                    '   constrained edge = 2 has been encountered.
                                                    he1.twinHE.nextHE.edgeType = 1  'Flag this triangle to be added to the combining polygons code until set back to 2.
                                                    he1.twinHE.nextHE.nextHE.edgeType = 1   'Flag this triangle to be added to the combining polygons code until set back to 2.
                                                    he1 = he1.twinHE.nextHE
                                                    finished = True
                                                    poly = True
                                                Else
                                                    poly = True
                                                End If
                                            End If
                                        End If
                                        If poly = False Then
                                            'Add a point at the center of the triangle (center of the triangle's edge.)
                                            'Far-ish part of the DA triangle (not this DA triangle).
                                            x2 = (_vList(he1.v2 - 1).x + _vList(he1.twinHE.v2 - 1).x) / 2
                                            y2 = (_vList(he1.v2 - 1).y + _vList(he1.twinHE.v2 - 1).y) / 2
                                            center.Add(New clsPoint(x2, y2, 0))
                                            If center.Count = 2 Then
                                                lineEndPtX = findStartPoint(lineEndHE1, center)
                                                center.RemoveAt(0)
                                                center.Insert(0, lineEndPtX)
                                            End If
                                        Else
                                            If finished = True Then
                                                If center.Count > 1 Then
                                                    lineEndPt = findEndPoint(he1, center)
                                                Else
                                                    lineEndPt = New clsPoint(x2, y2, 0)
                                                End If
                                                center.Add(lineEndPt)
                                            End If
                                        End If
                                    Loop
                                    ' Fewer than three points means the walk stopped without
                                    ' crossing a triangle or reaching a dead end. Lines shorter
                                    ' than minWidth, as measured by calcPntlistLength, are also
                                    ' dropped.
                                    If center.Count < 3 Then
                                        'Throw away a diad.
                                    Else
                                        searchDist = calcPntlistLength(center)
                                        If searchDist < minWidth Then
                                            'Skip. It creates too many quad-split 
                                            '   triangles that are too short.
                                        Else
                                            index = lineEndPt.x.ToString("F10") + "|" + lineEndPt.y.ToString("F10")
                                            If Not (dict.ContainsKey(index)) Then
                                                ptList.Add(center)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            'Write the corner centerlines to the output file
            For Each value In ptList
                If Not (value Is Nothing) Then
                    If value.Count > 1 Then
                        writer.Write(value.Count + 1)
                        For Each pt1 In value
                            writer.Write(pt1.x)
                            writer.Write(pt1.y)
                        Next
                        writer.Write(_dZero)
                        writer.Write(_dZero)
                        cnt += 1
                    End If
                End If
            Next
            ptList.Clear()


            If showProgress Then
                If frmProg.cancelPressed = True Then
                    Call ET_WriteLogEntry("User interrupt", "wCenterLinesIn", False)
                    writer.Close()
                    Return 1000001
                Else
                    frmProg.updateProgress("Creating Centerlines - step 4 of 5", "", 4)
                End If
            End If

            For n = 0 To _tList.Count - 1
                If _tList(n).he.v2 < 9 Or _
                             _tList(n).he.nextHE.v2 < 9 Or _
                             _tList(n).he.nextHE.nextHE.v2 < 9 Then
                    'Skip a triangle that is formed by the triangulation between interior polygons
                Else
                    If _tList(n).inDA > 0 Then      'Was > 0
                        t0 = _tList(n)
                        count0 = 0
                        If t0.he.edgeType = 2 Then count0 += 1
                        If t0.he.nextHE.edgeType = 2 Then count0 += 1
                        If t0.he.nextHE.nextHE.edgeType = 2 Then count0 += 1
                        ' Exactly one type 2 edge is left only in triangles whose constrained
                        ' edges the earlier walks did not change to 3 or 1.
                        If count0 = 1 Then
                            'a branch line is within or entering the DA triangle
                            '   Does the triangle have a constrained edge (edgeType = 2).
                            'Only the center constrained triangle edge has an edgeType = 2.
                            'If there were a entering and departing edge both would 
                            '   have an edgeType = 2, but there was only one constrained 
                            '   edge in the processed triangle.
                            If t0.he.edgeType = 2 Then
                                ' he2 is the edge that follows the constrained one. The line
                                ' starts at its midpoint and then moves to the midpoint of
                                ' he2.nextHE.
                                he2 = t0.he.nextHE
                            Else
                                If t0.he.nextHE.edgeType = 2 Then
                                    he2 = t0.he.nextHE.nextHE
                                Else
                                    he2 = t0.he
                                End If
                            End If
                            pair = New List(Of clsPoint)
                            x1 = (_vList(he2.v2 - 1).x + _vList(he2.twinHE.v2 - 1).x) / 2
                            y1 = (_vList(he2.v2 - 1).y + _vList(he2.twinHE.v2 - 1).y) / 2
                            pair.Add(New clsPoint(x1, y1, 0))
                            p1 = he2.nextHE
                            x2 = (_vList(p1.v2 - 1).x + _vList(p1.twinHE.v2 - 1).x) / 2
                            y2 = (_vList(p1.v2 - 1).y + _vList(p1.twinHE.v2 - 1).y) / 2
                            pair.Add(New clsPoint(x2, y2, 0))
                            closeJct = False
                            ' A dead end gets no special ending here, and there is no length
                            ' filter. Every pair with at least two points is written.
                            Do While closeJct = False
                                If p1.twinHE.nextHE.edgeType = 0 And p1.twinHE.nextHE.nextHE.edgeType = 2 Then
                                    p1.twinHE.nextHE.nextHE.edgeType = 3
                                    p1 = p1.twinHE.nextHE
                                Else
                                    If p1.twinHE.nextHE.nextHE.edgeType = 0 And p1.twinHE.nextHE.edgeType = 2 Then
                                        p1.twinHE.nextHE.edgeType = 3
                                        p1 = p1.twinHE.nextHE.nextHE
                                    Else
                                        closeJct = True
                                    End If
                                End If
                                If closeJct = False Then
                                    x2 = (_vList(p1.v2 - 1).x + _vList(p1.twinHE.v2 - 1).x) / 2
                                    y2 = (_vList(p1.v2 - 1).y + _vList(p1.twinHE.v2 - 1).y) / 2
                                    'Save the next edge's midpoint
                                    pair.Add(New clsPoint(x2, y2, 0))
                                End If
                            Loop
                            ptList.Add(pair)
                        End If
                    End If
                End If
            Next
            'Write the branch centerlines to the output file
            Dim pnt As List(Of clsPoint)
            For Each pnt In ptList
                If Not (pnt Is Nothing) Then
                    If pnt.Count > 1 Then
                        writer.Write(pnt.Count + 1)
                        For Each pt1 In pnt
                            writer.Write(pt1.x)
                            writer.Write(pt1.y)
                        Next
                        writer.Write(_dZero)
                        writer.Write(_dZero)
                        cnt += 1
                    End If
                End If
            Next


            If showProgress Then
                If frmProg.cancelPressed = True Then
                    Call ET_WriteLogEntry("User interrupt", "wCenterLinesIn", False)
                    writer.Close()
                    Return 1000001
                Else
                    frmProg.updateProgress("Creating Centerlines - step 5 of 5", "", 5)
                End If
            End If

            ' In triangles with inDA above 0, edges flagged 3 or 4 are set back to 2 on both
            ' half-edges, and those triangles keep their positive inDA. Every other triangle has
            ' inDA reset to 0.
            For m1 = 0 To _tList.Count - 1
                If _tList(m1).he.v2 < 9 Or _
                            _tList(m1).he.nextHE.v2 < 9 Or _
                            _tList(m1).he.nextHE.nextHE.v2 < 9 Then

                    _tList(m1).inDA = 0
                Else
                    If _tList(m1).inDA > 0 Then
                        'Restore the flagged edges to constrained edges (edgeType = 2).
                        t1a = _tList(m1)
                        he1a = t1a.he
                        If he1a.edgeType = 3 Or he1a.edgeType = 4 Then
                            he1a.edgeType = 2
                            he1a.twinHE.edgeType = 2
                        End If
                        If he1a.nextHE.edgeType = 3 Or he1a.nextHE.edgeType = 4 Then
                            he1a.nextHE.edgeType = 2
                            he1a.nextHE.twinHE.edgeType = 2
                        End If
                        If he1a.nextHE.nextHE.edgeType = 3 Or he1a.nextHE.nextHE.edgeType = 4 Then
                            he1a.nextHE.nextHE.edgeType = 2
                            he1a.nextHE.nextHE.twinHE.edgeType = 2

                        End If
                    Else
                        _tList(m1).inDA = 0
                    End If
                End If
            Next

            writer.Close()
            If showProgress Then frmProg.Hide()

            ' Success returns the number of polylines written as a negative value, so it cannot be
            ' confused with the positive status codes 1000001 (cancelled) and 1000099 (exception).
            ' For example, 12 polylines give -12, and a run that writes none returns 0.
            Return -cnt

        Catch ex As Exception
            ' On an exception, the message and the version string are logged and 1000099 is
            ' returned.
            Dim Msg As String = "!" & ex.Message & ET_GetVerString()
            Call ET_WriteLogEntry(Msg, "wCenterlinesIn", False)
            writer.Close()
            Return 1000099
        End Try
    End Function

End Class
