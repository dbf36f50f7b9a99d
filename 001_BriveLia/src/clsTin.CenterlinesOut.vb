' Builds centerline polylines through the triangle network and writes them to a binary file, in
' five passes over the triangle list that report progress and can be cancelled. Triangles are
' first sorted in their inDA field (-1 excluded, 0 undecided, 1 eligible) by a flood across type-0
' sides, a call to removeFlatTriangles and a width check against minWidth. The later passes walk
' from side midpoint to side midpoint through neighbouring triangles, continuing where one side is
' open (type 0) and the other is a wall (type 2), and they re-mark the walls they pass so later
' walks stop there. Open line ends wait in a dictionary keyed by their formatted coordinates until
' a junction center closes them, and each finished line is written as a count followed by x/y
' pairs and a terminating pair. Edge types above 2 are set back to 2 at the end, and the function
' returns the negated number of lines written, 1000001 on cancel, or 1000099 on an error caught
' inside its Try.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class clsTin

    ''' <summary>
    ''' frmProg may be Nothing, in which case no progress is shown and no cancel check happens.
    ''' minWidth drops narrow gaps and short lines, while maxWidth only scales the length handed to
    ''' removeFlatTriangles. The inDA and edgeType values of the instance's triangles and half-edges
    ''' are changed in place and stay changed after return.
    ''' </summary>
    Public Function wCenterlinesOut(ByVal outFileName As String, ByVal minWidth As Double, ByVal maxWidth As Double, ByRef frmProg As frmRun) As Integer

        ' The file is opened before the Try, so a failure to create it reaches the caller instead
        ' of yielding 1000099. FileMode.Create truncates an existing file.
        Dim binWriter As BinaryWriter = New BinaryWriter(File.Open(outFileName, FileMode.Create))
        Dim isFirstPoint As Boolean = False
        Dim bCallform As Boolean
        ' Counts the records written to the file; it is returned negated.
        Dim nFeatureCnt As Integer = 0
        Dim sKey As String
        Dim cenPnt As clsPoint
        Dim dX As Double
        Dim dY As Double
        Dim dResult As Double
        Dim nCnt As Integer
        bCallform = False
        Dim dTotLength As Double
        Dim tvi As Integer
        Dim thisTriangle As clsTriangle
        Dim stkTriangles As List(Of clsTriangle)
        Dim nCntTri3 As Integer

        Try

            'Start form
            If Not (frmProg Is Nothing) Then bCallform = True
            If bCallform = True Then
                ' Five steps are reported. Each later stage checks cancelPressed before calling
                ' updateProgress with the next step number.
                frmProg.initStep("Creating Centerlines - step 1 of 5", "Processing", 1, 5, 1)
                frmProg.Show()
                ' Lets the form paint before the long loops begin, since they run on the calling
                ' thread without yielding.
                Application.DoEvents()
            End If

            'Init inDA for flat triangles selection
            For tvi = 0 To _tList.Count - 1
                ' inDA is the per-triangle tag shared by every pass. It is reset here so values
                ' left by an earlier run do not affect the flood.
                _tList(tvi).inDA = 0
            Next tvi

            'Tag flat triangles
            nCntTri3 = 0
            ' Used as a first-in first-out queue: RemoveAt(0) takes the front entry and neighbours
            ' are added at the back, so the flood spreads breadth first.
            stkTriangles = New List(Of clsTriangle)
            For tvi = 0 To _tList.Count - 1
                ' Only triangles whose three vertices all have indices above 8 take part. The same
                ' test guards every pass, and triangles failing it are set to -1 here and back to
                ' 0 in step 5.
                If _tList(tvi).he.v2 > 8 And _tList(tvi).he.nextHE.v2 > 8 And _tList(tvi).he.nextHE.nextHE.v2 > 8 Then
                    ' A triangle seeds a flood when the twin half-edge across any of its sides
                    ' carries a nonzero type.
                    If _tList(tvi).he.twinHE.edgeType > 0 Or _tList(tvi).he.nextHE.twinHE.edgeType > 0 Or _tList(tvi).he.nextHE.nextHE.twinHE.edgeType > 0 Then
                        thisTriangle = _tList(tvi)
                        stkTriangles.Clear()
                        stkTriangles.Add(thisTriangle)
                        ' The seed is marked even if an earlier flood already reached it. The
                        ' flood still stops at neighbours already at -1, so no triangle is
                        ' expanded twice by the same flood.
                        thisTriangle.inDA = -1
                        Do While stkTriangles.Count > 0

                            ' The flood crosses a side only when both of its half-edges are type 0
                            ' and the neighbour is still 0. Marking the neighbour when it is
                            ' queued keeps it from being queued a second time.
                            If thisTriangle.he.twinHE IsNot Nothing Then
                                If thisTriangle.he.edgeType = 0 And thisTriangle.he.twinHE.edgeType = 0 And thisTriangle.he.twinHE.triangle.inDA = 0 Then
                                    thisTriangle.he.twinHE.triangle.inDA = -1
                                    stkTriangles.Add(thisTriangle.he.twinHE.triangle)
                                End If
                            End If

                            If thisTriangle.he.nextHE.twinHE IsNot Nothing Then
                                If thisTriangle.he.nextHE.edgeType = 0 And thisTriangle.he.nextHE.twinHE.edgeType = 0 And thisTriangle.he.nextHE.twinHE.triangle.inDA = 0 Then
                                    thisTriangle.he.nextHE.twinHE.triangle.inDA = -1
                                    stkTriangles.Add(thisTriangle.he.nextHE.twinHE.triangle)
                                End If
                            End If

                            If thisTriangle.he.nextHE.nextHE.twinHE IsNot Nothing Then
                                If thisTriangle.he.nextHE.nextHE.edgeType = 0 And thisTriangle.he.nextHE.nextHE.twinHE.edgeType = 0 And thisTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                                    thisTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = -1
                                    stkTriangles.Add(thisTriangle.he.nextHE.nextHE.twinHE.triangle)
                                End If
                            End If

                            ' Drops the triangle just processed. thisTriangle then becomes the
                            ' next queued one, and the loop ends once the queue is empty.
                            stkTriangles.RemoveAt(0)
                            If stkTriangles.Count > 0 Then thisTriangle = stkTriangles(0)

                        Loop
                    End If
                Else
                    ' Triangles touching vertex indices 1 to 8 are excluded from every later pass.
                    _tList(tvi).inDA = -1
                End If

                nCntTri3 += 1

            Next tvi

            'Remove flat triangles
            dTotLength = Math.Sqrt(maxWidth * maxWidth * 1.25)
            ' The length passed is maxWidth times the square root of 1.25, about 1.118 times
            ' maxWidth; for maxWidth 10 it is the square root of 125, about 11.18. The eligibility
            ' pass below reads inDA after this call.
            Call removeFlatTriangles(dTotLength)

            'Tag elegible triangles
            For tvi = 0 To _tList.Count - 1
                ' Eligibility pass: only undecided triangles with at least one side of nonzero
                ' type are considered, and their type-2 sides (walls) are counted.
                If _tList(tvi).he.v2 > 8 And _tList(tvi).he.nextHE.v2 > 8 And _tList(tvi).he.nextHE.nextHE.v2 > 8 Then
                    If _tList(tvi).inDA = 0 Then
                        If _tList(tvi).he.edgeType > 0 Or _tList(tvi).he.nextHE.edgeType > 0 Or _tList(tvi).he.nextHE.nextHE.edgeType > 0 Then
                            thisTriangle = _tList(tvi)

                            'Don't count triangle with 3 starting edges
                            nCnt = 0
                            ' A triangle with no wall or with one wall falls to the final Else and
                            ' is marked eligible outright.
                            If thisTriangle.he.edgeType = 2 Then nCnt += 1
                            If thisTriangle.he.nextHE.edgeType = 2 Then nCnt += 1
                            If thisTriangle.he.nextHE.nextHE.edgeType = 2 Then nCnt += 1

                            ' Three walls leave no way through the triangle, so it is excluded.
                            If nCnt = 3 Then
                                _tList(tvi).inDA = -1
                            ElseIf nCnt = 2 Then
                                'Make sure edge left is bigger than minWidth else null all edges

                                dTotLength = 0
                                ' With two walls, the remaining side is the only gap and must be
                                ' at least minWidth long. With minWidth 5, a side of length 4
                                ' excludes the triangle and turns that side into a wall, while a
                                ' side of length 6 makes it eligible. If the remaining side is not
                                ' type 0 (for instance type 1), none of the three branches runs
                                ' and inDA stays 0.
                                If thisTriangle.he.edgeType = 0 Then
                                    ' The side length is measured from its two vertices in _vList.
                                    dTotLength = thisTriangle.he.edgeLength(_vList)
                                    If dTotLength < minWidth Then
                                        _tList(tvi).inDA = -1
                                        ' Both halves become walls, so the neighbouring triangle
                                        ' also sees the gap as closed.
                                        thisTriangle.he.edgeType = 2
                                        thisTriangle.he.twinHE.edgeType = 2
                                    Else
                                        _tList(tvi).inDA = 1
                                    End If

                                ElseIf thisTriangle.he.nextHE.edgeType = 0 Then
                                    dTotLength = thisTriangle.he.nextHE.edgeLength(_vList)
                                    If dTotLength < minWidth Then
                                        _tList(tvi).inDA = -1
                                        thisTriangle.he.nextHE.edgeType = 2
                                        thisTriangle.he.nextHE.twinHE.edgeType = 2
                                    Else
                                        _tList(tvi).inDA = 1
                                    End If

                                ElseIf thisTriangle.he.nextHE.nextHE.edgeType = 0 Then
                                    dTotLength = thisTriangle.he.nextHE.nextHE.edgeLength(_vList)
                                    If dTotLength < minWidth Then
                                        _tList(tvi).inDA = -1
                                        thisTriangle.he.nextHE.nextHE.edgeType = 2
                                        thisTriangle.he.nextHE.nextHE.twinHE.edgeType = 2
                                    Else
                                        _tList(tvi).inDA = 1
                                    End If

                                End If
                            Else
                                'Must have 1 start and 2 interm or 1 start and 1 end as a minimum
                                _tList(tvi).inDA = 1
                            End If
                        End If
                    End If
                End If
            Next tvi

            Dim leftHE As clsHEdge

            Dim edgeLength As Double
            Dim xTotal As Double
            Dim yTotal As Double

            ' pntList and isBiDirectionalsFirst receive exactly one entry per interList edge, so
            ' index i of each refers to the same edge. pntList holds Nothing where that edge's
            ' midpoint already ends an open line.
            Dim pntList As List(Of List(Of clsPoint))
            Dim isBiDirectionalsFirst As List(Of Boolean)
            Dim nInterCnt As Integer
            Dim pEndptF As clsPoint

            Dim avePntX As Double
            Dim avePntY As Double

            Dim fromRightToLeft As Boolean ' When start with right edge line may start from a start edge
            Dim processAsInterior As Boolean
            Dim interList As List(Of clsHEdge)
            Dim avgEdge As Double

            Dim triStart As clsTriangle
            Dim startHE As clsHEdge
            Dim edgeStart As clsHEdge

            ' Holds open lines that already have one end at a junction center. Each is keyed by
            ' the formatted midpoint where it waits, and it is written and removed once a second
            ' center is appended.
            Dim dictCenterLines As Dictionary(Of String, List(Of clsPoint))
            Dim pntCenter As clsPoint
            Dim pCenter As clsPoint

            Dim kvCenterline As KeyValuePair(Of String, List(Of clsPoint))
            Dim bdCenterLine As List(Of clsPoint)
            Dim pntFin As clsPoint

            Dim iXYcnt As Integer
            Dim thisTriangle2 As clsTriangle

            Dim edgeToCheck As clsHEdge
            Dim centerLine As List(Of clsPoint)

            Dim vEnd As clsVertex
            Dim vMid As clsPoint

            Dim avePntXt As Double
            Dim avePntYt As Double
            Dim followedCenter As Boolean
            Dim cenLine As List(Of clsPoint)
            Dim discoverDirection As Boolean

            Dim interLine As List(Of clsPoint)
            Dim nextHE As clsHEdge

            Dim nCntEndFlags As Integer

            'Trace critical cline
            dictCenterLines = New Dictionary(Of String, List(Of clsPoint))
            pntList = New List(Of List(Of clsPoint))
            isBiDirectionalsFirst = New List(Of Boolean)

            If bCallform = True Then

                ' On cancel the file is closed holding the lines written so far, and 1000001 is
                ' returned.
                If frmProg.cancelPressed = True Then
                    tCommon.ET_WriteLogEntry("User interrupt", "wCenterLinesOut", False)
                    binWriter.Close()
                    wCenterlinesOut = 1000001
                    Exit Function
                Else
                    frmProg.updateProgress("Creating Centerlines - step 2 of 5", "", 2)
                End If
            End If

            'From LEFT AND RIGHT anchor points
            For nCnt = 0 To _tList.Count - 1

                ' Step 2: an undecided triangle that borders an eligible one across a type-0 side
                ' becomes a junction. Its inDA is set to 1, and processInter is called with that
                ' side.
                If _tList(nCnt).he.v2 > 8 And _tList(nCnt).he.nextHE.v2 > 8 And _tList(nCnt).he.nextHE.nextHE.v2 > 8 Then
                    If _tList(nCnt).inDA = 0 Then

                        thisTriangle = _tList(nCnt)
                        triStart = thisTriangle

                        interList = New List(Of clsHEdge)
                        processAsInterior = False
                        ' Only the first qualifying side of the three is used; the other sides are
                        ' not checked once one matches.
                        If thisTriangle.he.twinHE.edgeType = 0 And thisTriangle.he.twinHE.triangle.inDA > 0 Then
                            'Start from this edge
                            thisTriangle.inDA = 1
                            startHE = thisTriangle.he
                            ' processInter returns the sides to trace from, which are checked for
                            ' Nothing and emptiness below. processAsInterior is read after the
                            ' call to choose how the junction center is found.
                            interList = processInter(startHE, processAsInterior)
                        ElseIf thisTriangle.he.nextHE.twinHE.edgeType = 0 And thisTriangle.he.nextHE.twinHE.triangle.inDA > 0 Then
                            thisTriangle.inDA = 1
                            startHE = thisTriangle.he.nextHE
                            interList = processInter(startHE, processAsInterior)
                        ElseIf thisTriangle.he.nextHE.nextHE.twinHE.edgeType = 0 And thisTriangle.he.nextHE.nextHE.twinHE.triangle.inDA > 0 Then
                            'Start from this edge
                            thisTriangle.inDA = 1
                            startHE = thisTriangle.he.nextHE.nextHE
                            interList = processInter(startHE, processAsInterior)
                        End If

                        If Not (interList Is Nothing) Then
                            If interList.Count > 0 Then
                                pntList.Clear()
                                isBiDirectionalsFirst.Clear()

                                xTotal = 0
                                yTotal = 0
                                isFirstPoint = False
                                nInterCnt = 0
                                avgEdge = 0

                                ' Despite its name, avgEdge ends up holding the longest interList
                                ' side. For sides of 3, 7 and 5 it becomes 7, and a dead-end trace
                                ' shorter than this is collapsed below.
                                For iXYcnt = 0 To interList.Count - 1
                                    avgEdge = Math.Max(avgEdge, interList(iXYcnt).edgeLength(_vList))
                                Next iXYcnt

                                For iXYcnt = 0 To interList.Count - 1
                                    edgeToCheck = interList(iXYcnt)

                                    ' The side midpoint is found from the v2 vertices of the
                                    ' half-edge and its twin; v2 is one-based, hence the -1.
                                    ' Adding the two coordinates in either order gives the same
                                    ' double, so the key is the same from both sides of the side.
                                    dX = (_vList(edgeToCheck.v2 - 1).x + _vList(edgeToCheck.twinHE.v2 - 1).x) / 2
                                    dY = (_vList(edgeToCheck.v2 - 1).y + _vList(edgeToCheck.twinHE.v2 - 1).y) / 2

                                    ' The key uses ten decimals, so a point at (1.5, 2) gives
                                    ' 1.5000000000|2.0000000000 under a culture with a dot
                                    ' separator. Points that agree to ten decimals share a key.
                                    sKey = dX.ToString("F10") & "|" & dY.ToString("F10")
                                    centerLine = New List(Of clsPoint)

                                    'Get a center point
                                    cenPnt = New clsPoint(dX, dY, 0)

                                    'Follow the left-right L to R or the center R to L
                                    fromRightToLeft = False

                                    edgeLength = 0

                                    ' A midpoint already in the dictionary is the open end of an
                                    ' earlier line, so it is not traced again. It gets a Nothing
                                    ' placeholder, and the earlier line is closed at this junction
                                    ' below.
                                    If dictCenterLines.ContainsKey(sKey) = False Then

                                        centerLine.Add(cenPnt)
                                        avePntXt = dX
                                        avePntYt = dY

                                        isFirstPoint = False
                                        nextHE = edgeToCheck
                                        ' Each step looks at the two other sides of the triangle
                                        ' that lies across nextHE.
                                        Do While isFirstPoint = False

                                            ' One side open and one wall means the corridor
                                            ' continues. The wall's half-edge becomes 3, so a
                                            ' later walk entering this triangle no longer finds
                                            ' the 0/2 pattern and stops; step 5 turns 3 back into
                                            ' 2.
                                            If nextHE.twinHE.nextHE.edgeType = 0 And nextHE.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                'New direction found
                                                nextHE.twinHE.nextHE.nextHE.edgeType = 3
                                                nextHE = nextHE.twinHE.nextHE

                                            ElseIf nextHE.twinHE.nextHE.nextHE.edgeType = 0 And nextHE.twinHE.nextHE.edgeType = 2 Then
                                                'New direction found
                                                nextHE.twinHE.nextHE.edgeType = 3
                                                nextHE = nextHE.twinHE.nextHE.nextHE

                                            ElseIf nextHE.twinHE.nextHE.edgeType = 2 And nextHE.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                'Dead end
                                                nextHE.twinHE.nextHE.edgeType = 1
                                                nextHE.twinHE.nextHE.nextHE.edgeType = 1

                                                nextHE = nextHE.twinHE.nextHE
                                                fromRightToLeft = True
                                                isFirstPoint = True
                                            Else
                                                isFirstPoint = True
                                            End If

                                            If isFirstPoint = False Then

                                                ' Each step appends the midpoint of the new side and
                                                ' adds its straight distance from the previous point
                                                ' to edgeLength.
                                                dX = (_vList(nextHE.v2 - 1).x + _vList(nextHE.twinHE.v2 - 1).x) / 2
                                                dY = (_vList(nextHE.v2 - 1).y + _vList(nextHE.twinHE.v2 - 1).y) / 2
                                                dResult = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))

                                                centerLine.Add(New clsPoint(dX, dY, 0))

                                                avePntXt = dX
                                                avePntYt = dY
                                                edgeLength = edgeLength + dResult

                                            End If

                                            ' At a dead end, the line is closed with findEndPoint
                                            ' once it has at least two points; otherwise it is
                                            ' closed with the vertex at the end of nextHE. dX and
                                            ' dY keep this end point for the collapse test below.
                                            If fromRightToLeft = True Then
                                                If centerLine.Count > 1 Then
                                                    pntFin = findEndPoint(nextHE, centerLine)
                                                    dX = pntFin.x
                                                    dY = pntFin.y
                                                Else
                                                    dX = _vList(nextHE.v2 - 1).x
                                                    dY = _vList(nextHE.v2 - 1).y
                                                    pntFin = New clsPoint(dX, dY, 0)
                                                End If

                                                dResult = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))
                                                centerLine.Add(pntFin)
                                                edgeLength = edgeLength + dResult
                                            End If

                                        Loop

                                        ' A dead-end trace shorter than the longest junction side
                                        ' is replaced by its end point alone and does not count
                                        ' toward the junction average. With avgEdge 7 and a trace
                                        ' of length 4, only the end point is kept, and below it
                                        ' can only close a line already waiting there.
                                        If edgeLength < avgEdge And fromRightToLeft = True Then
                                            centerLine.Clear()
                                            centerLine.Add(New clsPoint(dX, dY, 0))
                                            pntList.Add(centerLine)
                                            isBiDirectionalsFirst.Add(True)
                                        Else
                                            ' Other traces keep all their points and add the
                                            ' starting side midpoint to the average. The flag
                                            ' records whether the trace ended at a dead end, which
                                            ' decides the key used below.
                                            If fromRightToLeft = True Then
                                                pntList.Add(centerLine)
                                                isBiDirectionalsFirst.Add(True)
                                                xTotal = xTotal + cenPnt.x
                                                yTotal = yTotal + cenPnt.y
                                                nInterCnt += 1
                                            Else
                                                pntList.Add(centerLine)
                                                isBiDirectionalsFirst.Add(False)
                                                xTotal = xTotal + cenPnt.x
                                                yTotal = yTotal + cenPnt.y
                                                nInterCnt += 1
                                            End If
                                        End If

                                    Else
                                        'this entry
                                        xTotal = xTotal + cenPnt.x
                                        yTotal = yTotal + cenPnt.y
                                        nInterCnt += 1
                                        ' The placeholder keeps pntList aligned with interList,
                                        ' and the side midpoint still counts toward the average.
                                        pntList.Add(Nothing)
                                        isBiDirectionalsFirst.Add(False)
                                    End If

                                Next iXYcnt

                                'Get the center point
                                If processAsInterior = True Then
                                    ' For interior junctions findCenterTjunction chooses the
                                    ' center from the sides, traces and open lines. When it
                                    ' returns Nothing, the average is used instead.
                                    pntCenter = findCenterTjunction(interList, pntList, dictCenterLines)
                                    If pntCenter Is Nothing Then
                                        'Some should be a cul-de-sac added for 1 start edges
                                        If nInterCnt <= 1 Then
                                            ' When at most one midpoint was counted, the average
                                            ' would sit on that single midpoint, so the midpoints
                                            ' of all sides are averaged instead. Midpoints (0,0),
                                            ' (2,0) and (1,3) give (1,1).
                                            xTotal = 0
                                            yTotal = 0
                                            nInterCnt = 0
                                            For iXYcnt = 0 To interList.Count - 1
                                                edgeToCheck = interList(iXYcnt)
                                                dX = (_vList(edgeToCheck.v2 - 1).x + _vList(edgeToCheck.twinHE.v2 - 1).x) / 2
                                                dY = (_vList(edgeToCheck.v2 - 1).y + _vList(edgeToCheck.twinHE.v2 - 1).y) / 2
                                                xTotal = xTotal + dX
                                                yTotal = yTotal + dY
                                                nInterCnt += 1
                                            Next iXYcnt

                                            avePntX = xTotal / nInterCnt
                                            avePntY = yTotal / nInterCnt

                                        Else
                                            ' Here at least two midpoints were counted, and the
                                            ' center is their mean.
                                            avePntX = xTotal / nInterCnt
                                            avePntY = yTotal / nInterCnt
                                        End If

                                        pntCenter = New clsPoint(avePntX, avePntY, 0)
                                    End If
                                Else
                                    'Get average avePntY = valid point
                                    'Some should be a cul-de-sac added for 1 start edges
                                    If nInterCnt <= 1 Then
                                        ' This is the same fallback as for interior junctions.
                                        ' interList is not empty here, so the recomputed count is
                                        ' at least 1 and the division is defined.
                                        xTotal = 0
                                        yTotal = 0
                                        nInterCnt = 0
                                        For iXYcnt = 0 To interList.Count - 1
                                            edgeToCheck = interList(iXYcnt)
                                            dX = (_vList(edgeToCheck.v2 - 1).x + _vList(edgeToCheck.twinHE.v2 - 1).x) / 2
                                            dY = (_vList(edgeToCheck.v2 - 1).y + _vList(edgeToCheck.twinHE.v2 - 1).y) / 2
                                            xTotal = xTotal + dX
                                            yTotal = yTotal + dY
                                            nInterCnt += 1
                                        Next iXYcnt

                                        avePntX = xTotal / nInterCnt
                                        avePntY = yTotal / nInterCnt

                                    Else
                                        avePntX = xTotal / nInterCnt
                                        avePntY = yTotal / nInterCnt
                                    End If

                                    pntCenter = New clsPoint(avePntX, avePntY, 0)

                                End If

                                ' Attach pass: every trace and every open line that meets this
                                ' junction gets the junction center as one of its ends.
                                For iXYcnt = 0 To interList.Count - 1

                                    'Use average points for null pntList entries
                                    If pntList(iXYcnt) Is Nothing Then
                                        ' For a placeholder the side key is recomputed, and the
                                        ' line waiting there gets the center appended. That line
                                        ' is written once it has two or more points, and it then
                                        ' leaves the dictionary. If the key is no longer present,
                                        ' nothing is written.
                                        edgeToCheck = interList(iXYcnt)
                                        dX = (_vList(edgeToCheck.v2 - 1).x + _vList(edgeToCheck.twinHE.v2 - 1).x) / 2
                                        dY = (_vList(edgeToCheck.v2 - 1).y + _vList(edgeToCheck.twinHE.v2 - 1).y) / 2
                                        sKey = dX.ToString("F10") & "|" & dY.ToString("F10")

                                        'Add to aa existing line
                                        If dictCenterLines.ContainsKey(sKey) = True Then

                                            bdCenterLine = dictCenterLines.Item(sKey)
                                            bdCenterLine.Add(pntCenter)

                                            If bdCenterLine.Count > 1 Then
                                                'This means we must write this line to disk
                                                'We have to write a binary file that can be read by the
                                                'cvtshp program. To do this we must write number of points
                                                'including a terminal 0,0 points in binary form
                                                binWriter.Write(bdCenterLine.Count + 1)
                                                For Each bLinePnt As clsPoint In bdCenterLine
                                                    binWriter.Write(bLinePnt.x)
                                                    binWriter.Write(bLinePnt.y)
                                                Next bLinePnt
                                                binWriter.Write(_dZero)
                                                binWriter.Write(_dZero)
                                                nFeatureCnt = nFeatureCnt + 1
                                            End If

                                            ' Removing the key means a later junction reaching the
                                            ' same midpoint starts a new trace instead of
                                            ' extending a line that is already written.
                                            dictCenterLines.Remove(sKey)
                                        End If

                                    Else
                                        'Insert in from first slot
                                        If pntList(iXYcnt).Count > 1 Then
                                            ' Inserting at 0 makes the junction center the first
                                            ' point of a trace that has two or more points.
                                            pntList(iXYcnt).Insert(0, pntCenter)

                                            ' This picks the point where the line waits. A
                                            ' dead-end line uses index 1, the side midpoint the
                                            ' trace started from; any other line uses its last
                                            ' point, where the walk stopped. For center C and
                                            ' trace [m1, m2, m3], the line becomes [C, m1, m2,
                                            ' m3], keyed by m1 after a dead end and by m3
                                            ' otherwise.
                                            If isBiDirectionalsFirst(iXYcnt) = True Then
                                                pCenter = pntList(iXYcnt)(1)
                                            Else
                                                pCenter = pntList(iXYcnt)(pntList(iXYcnt).Count - 1)
                                            End If

                                            sKey = pCenter.x.ToString("F10") & "|" & pCenter.y.ToString("F10")

                                            ' If another line already waits at that key, this line
                                            ' is not stored and so is neither written nor kept.
                                            If dictCenterLines.ContainsKey(sKey) = False Then
                                                dictCenterLines.Add(sKey, pntList(iXYcnt))
                                            End If
                                        Else
                                            'Add to aa existing line
                                            pCenter = pntList(iXYcnt)(0)
                                            ' A one-point entry is either a collapsed dead end or
                                            ' a trace that could not move. It only closes a line
                                            ' already waiting at that point, and if none waits the
                                            ' point is dropped.
                                            sKey = pCenter.x.ToString("F10") & "|" & pCenter.y.ToString("F10")
                                            If dictCenterLines.ContainsKey(sKey) = True Then
                                                'Get Line
                                                bdCenterLine = dictCenterLines.Item(sKey)
                                                bdCenterLine.Add(pntCenter)

                                                If bdCenterLine.Count > 1 Then
                                                    'This means we must write this line to disk
                                                    'We have to write a binary file that can be read by the
                                                    'cvtshp program. To do this we must write number of points
                                                    'including a terminal 0,0 points in binary form
                                                    binWriter.Write(bdCenterLine.Count + 1)
                                                    For Each bLinePnt As clsPoint In bdCenterLine
                                                        binWriter.Write(bLinePnt.x)
                                                        binWriter.Write(bLinePnt.y)
                                                    Next bLinePnt
                                                    binWriter.Write(_dZero)
                                                    binWriter.Write(_dZero)
                                                    nFeatureCnt = nFeatureCnt + 1
                                                End If

                                                dictCenterLines.Remove(sKey)
                                            End If

                                        End If
                                    End If

                                Next iXYcnt

                            End If
                        End If
                    End If
                End If
            Next nCnt

            'Write current center lines
            For Each kvCenterline In dictCenterLines
                bdCenterLine = kvCenterline.Value
                If Not (bdCenterLine Is Nothing) Then
                    If bdCenterLine.Count > 1 Then
                        ' After all junctions, lines still open are written with just their one
                        ' center end. A record's count includes the trailing pair, so a
                        ' three-point line is written as 4 followed by four x/y pairs.
                        binWriter.Write(bdCenterLine.Count + 1)
                        For Each bLinePnt As clsPoint In bdCenterLine
                            binWriter.Write(bLinePnt.x)
                            binWriter.Write(bLinePnt.y)
                        Next bLinePnt
                        binWriter.Write(_dZero)
                        binWriter.Write(_dZero)
                        nFeatureCnt = nFeatureCnt + 1
                    End If
                End If
            Next kvCenterline
            ' The dictionary is emptied before step 3, so the lookups there start from no open
            ' lines.
            dictCenterLines.Clear()
            pntList.Clear()

            If bCallform = True Then

                If frmProg.cancelPressed = True Then
                    tCommon.ET_WriteLogEntry("User interrupt", "wCenterLinesOut", False)
                    binWriter.Close()
                    wCenterlinesOut = 1000001
                    Exit Function
                Else
                    frmProg.updateProgress("Creating Centerlines - step 3 of 5", "", 3)
                End If
            End If

            'Follow critical lines up the center of flat areas
            For nCnt = 0 To _tList.Count - 1
                ' Step 3: an eligible triangle with exactly two walls is treated as a tip, and a
                ' line is grown from it inward. Sides re-marked 3 or 1 in step 2 do not count as
                ' walls here.
                If _tList(nCnt).he.v2 > 8 And _tList(nCnt).he.nextHE.v2 > 8 And _tList(nCnt).he.nextHE.nextHE.v2 > 8 Then
                    If _tList(nCnt).inDA > 0 Then

                        thisTriangle = _tList(nCnt)

                        'Count the end edges of this triangle
                        nCntEndFlags = 0
                        If thisTriangle.he.edgeType = 2 Then nCntEndFlags += 1
                        If thisTriangle.he.nextHE.edgeType = 2 Then nCntEndFlags += 1
                        If thisTriangle.he.nextHE.nextHE.edgeType = 2 Then nCntEndFlags += 1

                        If nCntEndFlags = 2 Then

                            'The only start point for this triangle is on the right R to L
                            dTotLength = 0

                            vEnd = Nothing
                            leftHE = Nothing

                            ' The open side becomes leftHE, and the other two sides are set to 1
                            ' so the tip counts as closed. If no side is type 0, the third side is
                            ' used anyway.
                            If thisTriangle.he.edgeType = 0 Then
                                leftHE = thisTriangle.he
                                ' The line starts at the vertex at the end of leftHE.nextHE and
                                ' then runs to the midpoint of leftHE.
                                vEnd = _vList(leftHE.nextHE.v2 - 1)
                                edgeStart = leftHE.nextHE
                                leftHE.nextHE.edgeType = 1
                                leftHE.nextHE.nextHE.edgeType = 1
                            ElseIf thisTriangle.he.nextHE.edgeType = 0 Then
                                leftHE = thisTriangle.he.nextHE
                                vEnd = _vList(leftHE.nextHE.v2 - 1)
                                edgeStart = leftHE.nextHE
                                leftHE.nextHE.edgeType = 1
                                leftHE.nextHE.nextHE.edgeType = 1
                            Else
                                leftHE = thisTriangle.he.nextHE.nextHE
                                vEnd = _vList(leftHE.nextHE.v2 - 1)
                                edgeStart = leftHE.nextHE
                                leftHE.nextHE.edgeType = 1
                                leftHE.nextHE.nextHE.edgeType = 1
                            End If

                            If Not (leftHE Is Nothing) Then

                                vMid = New clsPoint(vEnd.x, vEnd.y, 0)

                                pEndptF = New clsPoint(vEnd.x, vEnd.y, 0)
                                sKey = pEndptF.x.ToString("F10") & "|" & pEndptF.y.ToString("F10")

                                dX = pEndptF.x
                                dY = pEndptF.y

                                If dictCenterLines.ContainsKey(sKey) = False Then

                                    followedCenter = False
                                    discoverDirection = False
                                    cenLine = New List(Of clsPoint)
                                    cenLine.Add(pEndptF)

                                    ' The second point is the midpoint of the open side, and its
                                    ' distance from the starting vertex begins dTotLength.
                                    dX = (_vList(leftHE.v2 - 1).x + _vList(leftHE.twinHE.v2 - 1).x) / 2
                                    dY = (_vList(leftHE.v2 - 1).y + _vList(leftHE.twinHE.v2 - 1).y) / 2

                                    avePntXt = pEndptF.x
                                    avePntYt = pEndptF.y
                                    edgeLength = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))
                                    dTotLength += edgeLength
                                    avePntXt = dX
                                    avePntYt = dY

                                    cenLine.Add(New clsPoint(dX, dY, 0))

                                    'Follow centerLine upwards
                                    Do While discoverDirection = False

                                        ' The walk stops when the triangle across leftHE is
                                        ' excluded (inDA -1). Otherwise it follows the same rules
                                        ' as in step 2, with followedCenter marking a dead end at
                                        ' the far side.
                                        If leftHE.twinHE.triangle.inDA >= 0 Then
                                            If leftHE.twinHE.nextHE.edgeType = 0 And leftHE.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                'New direction found
                                                leftHE.twinHE.nextHE.nextHE.edgeType = 3
                                                leftHE = leftHE.twinHE.nextHE

                                            ElseIf leftHE.twinHE.nextHE.nextHE.edgeType = 0 And leftHE.twinHE.nextHE.edgeType = 2 Then
                                                'New direction found
                                                leftHE.twinHE.nextHE.edgeType = 3
                                                leftHE = leftHE.twinHE.nextHE.nextHE

                                            ElseIf leftHE.twinHE.nextHE.edgeType = 2 And leftHE.twinHE.nextHE.nextHE.edgeType = 2 Then
                                                'Dead end
                                                leftHE.twinHE.nextHE.edgeType = 1
                                                leftHE.twinHE.nextHE.nextHE.edgeType = 1
                                                leftHE = leftHE.twinHE.nextHE
                                                followedCenter = True
                                                discoverDirection = True
                                            Else
                                                discoverDirection = True
                                            End If
                                        Else
                                            discoverDirection = True
                                        End If


                                        If discoverDirection = False Then

                                            dX = (_vList(leftHE.v2 - 1).x + _vList(leftHE.twinHE.v2 - 1).x) / 2
                                            dY = (_vList(leftHE.v2 - 1).y + _vList(leftHE.twinHE.v2 - 1).y) / 2
                                            cenLine.Add(New clsPoint(dX, dY, 0))

                                            dResult = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))
                                            dTotLength = dTotLength + dResult

                                            If cenLine.Count = 2 Then
                                                vMid = findStartPoint(edgeStart, cenLine)
                                                cenLine.Insert(0, vMid)
                                            End If

                                            avePntXt = dX
                                            avePntYt = dY

                                        End If

                                        ' At a far dead end, the line is closed with the point
                                        ' from findEndPoint, and its length is extended to that
                                        ' point.
                                        If followedCenter = True Then

                                            If cenLine.Count > 1 Then
                                                pEndptF = findEndPoint(leftHE, cenLine)
                                                dX = pEndptF.x
                                                dY = pEndptF.y
                                            Else
                                                dX = _vList(leftHE.v2 - 1).x
                                                dY = _vList(leftHE.v2 - 1).y
                                                pEndptF = New clsPoint(dX, dY, 0)

                                            End If

                                            cenLine.Add(pEndptF)

                                            dResult = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))
                                            dTotLength = dTotLength + dResult
                                        End If

                                    Loop

                                    ' A line is discarded if it has fewer than three points (the
                                    ' start vertex and one midpoint) or is shorter in total than
                                    ' minWidth. With minWidth 5, a first step of 2 plus two steps
                                    ' of 1.5 gives exactly 5, and the line is kept.
                                    If cenLine.Count < 3 Then
                                    Else
                                        If dTotLength < minWidth Then
                                        Else

                                            sKey = pEndptF.x.ToString("F10") & "|" & pEndptF.y.ToString("F10")
                                            If dictCenterLines.ContainsKey(sKey) = False Then
                                                'New line. Add now
                                                pntList.Add(cenLine)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next nCnt

            'Write current center lines
            For Each bdCenterLine In pntList
                ' Step 3 lines are written straight from pntList and are never placed in the
                ' dictionary.
                If Not (bdCenterLine Is Nothing) Then
                    If bdCenterLine.Count > 1 Then
                        binWriter.Write(bdCenterLine.Count + 1)
                        For Each bLinePnt As clsPoint In bdCenterLine
                            binWriter.Write(bLinePnt.x)
                            binWriter.Write(bLinePnt.y)
                        Next bLinePnt
                        binWriter.Write(_dZero)
                        binWriter.Write(_dZero)
                        nFeatureCnt = nFeatureCnt + 1
                    End If
                End If
            Next
            pntList.Clear()

            'Now do critical center Lines for everything else. If triangle starts on edge move inwards to
            'next edge
            If bCallform = True Then

                If frmProg.cancelPressed = True Then
                    tCommon.ET_WriteLogEntry("User interrupt", "wCenterLinesOut", False)
                    binWriter.Close()
                    wCenterlinesOut = 1000001
                    Exit Function
                Else
                    frmProg.updateProgress("Creating Centerlines - step 4 of 5", "", 4)
                End If
            End If

            ' Step 4: each eligible triangle with exactly one wall starts a line inside itself and
            ' walks outward in one direction only.
            For nCnt = 0 To _tList.Count - 1
                If _tList(nCnt).he.v2 > 8 And _tList(nCnt).he.nextHE.v2 > 8 And _tList(nCnt).he.nextHE.nextHE.v2 > 8 Then
                    If _tList(nCnt).inDA > 0 Then

                        thisTriangle2 = _tList(nCnt)

                        nCntTri3 = 0
                        If thisTriangle2.he.edgeType = 2 Then nCntTri3 += 1
                        If thisTriangle2.he.nextHE.edgeType = 2 Then nCntTri3 += 1
                        If thisTriangle2.he.nextHE.nextHE.edgeType = 2 Then nCntTri3 += 1

                        If nCntTri3 = 1 Then
                            'This triangle has only 1 end edge.
                            'Start at the interior line and examine midle of next triangle
                            dTotLength = 0
                            ' edgeStart is the side that follows the wall in the nextHE cycle. A
                            ' wall on he gives he.nextHE, a wall on he.nextHE gives the third
                            ' side, and a wall on the third side gives he. The walk then leaves
                            ' through edgeStart.nextHE, the side before the wall.
                            If thisTriangle2.he.edgeType = 2 Then
                                edgeStart = thisTriangle2.he.nextHE
                            ElseIf thisTriangle2.he.nextHE.edgeType = 2 Then
                                edgeStart = thisTriangle2.he.nextHE.nextHE
                            Else
                                edgeStart = thisTriangle2.he
                            End If

                            interLine = New List(Of clsPoint)

                            dX = (_vList(edgeStart.v2 - 1).x + _vList(edgeStart.twinHE.v2 - 1).x) / 2
                            dY = (_vList(edgeStart.v2 - 1).y + _vList(edgeStart.twinHE.v2 - 1).y) / 2

                            interLine.Add(New clsPoint(dX, dY, 0))
                            avePntXt = dX
                            avePntYt = dY

                            nextHE = edgeStart.nextHE
                            dX = (_vList(nextHE.v2 - 1).x + _vList(nextHE.twinHE.v2 - 1).x) / 2
                            dY = (_vList(nextHE.v2 - 1).y + _vList(nextHE.twinHE.v2 - 1).y) / 2

                            edgeLength = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))
                            dTotLength += edgeLength
                            avePntXt = dX
                            avePntYt = dY

                            interLine.Add(New clsPoint(dX, dY, 0))

                            discoverDirection = False
                            ' Only the corridor rule applies here. A dead end, an already marked
                            ' wall or two open sides all stop the walk, and no end point is added.
                            Do While discoverDirection = False

                                If nextHE.twinHE.nextHE.edgeType = 0 And nextHE.twinHE.nextHE.nextHE.edgeType = 2 Then
                                    'New direction found
                                    nextHE.twinHE.nextHE.nextHE.edgeType = 3
                                    nextHE = nextHE.twinHE.nextHE

                                ElseIf nextHE.twinHE.nextHE.nextHE.edgeType = 0 And nextHE.twinHE.nextHE.edgeType = 2 Then
                                    'New direction found
                                    nextHE.twinHE.nextHE.edgeType = 3
                                    nextHE = nextHE.twinHE.nextHE.nextHE

                                Else
                                    discoverDirection = True
                                End If

                                If discoverDirection = False Then

                                    dX = (_vList(nextHE.v2 - 1).x + _vList(nextHE.twinHE.v2 - 1).x) / 2
                                    dY = (_vList(nextHE.v2 - 1).y + _vList(nextHE.twinHE.v2 - 1).y) / 2
                                    interLine.Add(New clsPoint(dX, dY, 0))

                                    edgeLength = Math.Sqrt((dX - avePntXt) * (dX - avePntXt) + (dY - avePntYt) * (dY - avePntYt))
                                    dTotLength = dTotLength + edgeLength

                                    avePntXt = dX
                                    avePntYt = dY

                                End If

                            Loop

                            'Keep if more than 2 points and not shorter than minWidth
                            If interLine.Count > 2 Then
                                If dTotLength < minWidth Then
                                Else
                                    pntList.Add(interLine)
                                End If
                            End If
                        End If
                    End If
                End If

            Next nCnt

            'Write current center lines
            For Each bdCenterLine In pntList
                If Not (bdCenterLine Is Nothing) Then
                    If bdCenterLine.Count > 1 Then
                        binWriter.Write(bdCenterLine.Count + 1)
                        For Each bLinePnt As clsPoint In bdCenterLine
                            binWriter.Write(bLinePnt.x)
                            binWriter.Write(bLinePnt.y)
                        Next bLinePnt
                        binWriter.Write(_dZero)
                        binWriter.Write(_dZero)
                        nFeatureCnt = nFeatureCnt + 1
                    End If
                End If
            Next

            'Compress string HEdge array with flag
            If bCallform = True Then

                If frmProg.cancelPressed = True Then
                    tCommon.ET_WriteLogEntry("User interrupt", "wCenterLinesOut", False)
                    binWriter.Close()
                    wCenterlinesOut = 1000001
                    Exit Function
                Else
                    frmProg.updateProgress("Creating Centerlines - step 5 of 5", "", 5)
                End If
            End If

            ' Compress flags
            For nCnt = 0 To _tList.Count - 1
                ' Step 5: for each eligible triangle, any side above 2 is set back to 2 on both
                ' halves, so walls marked during the walks read as walls again. Sides set to 1 at
                ' dead ends stay 1.
                If _tList(nCnt).he.v2 > 8 And _tList(nCnt).he.nextHE.v2 > 8 And _tList(nCnt).he.nextHE.nextHE.v2 > 8 Then
                    If _tList(nCnt).inDA > 0 Then

                        thisTriangle2 = _tList(nCnt)
                        edgeStart = thisTriangle2.he

                        If edgeStart.edgeType > 2 Then
                            edgeStart.edgeType = 2
                            edgeStart.twinHE.edgeType = 2
                        End If

                        If edgeStart.nextHE.edgeType > 2 Then
                            edgeStart.nextHE.edgeType = 2
                            edgeStart.nextHE.twinHE.edgeType = 2
                        End If

                        If edgeStart.nextHE.nextHE.edgeType > 2 Then
                            edgeStart.nextHE.nextHE.edgeType = 2
                            edgeStart.nextHE.nextHE.twinHE.edgeType = 2
                        End If


                    End If
                Else
                    ' Excluded-vertex triangles return to 0; all other triangles keep the inDA
                    ' values given by the passes.
                    _tList(nCnt).inDA = 0
                End If
            Next nCnt

            ' Closing flushes the writer and releases the file before the count is returned.
            binWriter.Close()

            ' The line count is returned negated: three lines give -3 and no lines give 0, both
            ' distinct from the positive status codes.
            Return -nFeatureCnt

        Catch Exp As Exception
            ' The message is logged with the version string, the file is closed holding whatever
            ' was already written, and 1000099 becomes the result.
            tCommon.ET_WriteLogEntry("!" & Exp.Message & tCommon.ET_GetVerString(), "wCenterlinesOut", False)
            binWriter.Close()
            wCenterlinesOut = 1000099
        End Try
    End Function

End Class
