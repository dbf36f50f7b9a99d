' Builds polygons from line segments read from a binary file, planar-graph style. createTopology
' turns each segment into a pair of opposite half-edges, hung off node keys made from the endpoint
' coordinates. removeDangles prunes chains that end at a node of degree one. constructPolygons
' sorts the edges at each node by angle and links them into face cycles, then splits those cycles
' into rings, gives each ring an orientation and attaches orientation-1 rings to a containing
' orientation -1 ring. createPolygons writes the orientation -1 rings with their inner rings; each
' step reads the dictionaries and ring list left by the step before it.
Imports System.IO
Public Class clsTopology
    ''' <summary>
    ''' Maps a node key of the form "x|y" to the half-edges stored under that node, where the node
    ''' is the first key given to each edge's constructor.
    ''' </summary>
    Protected _nDict As Dictionary(Of String, List(Of clsTopEdge))
    ''' <summary>
    ''' Maps a segment ID from the input file to that segment's kept points, in file order; edges
    ''' refer to their geometry only through this ID.
    ''' </summary>
    Protected _segDict As Dictionary(Of Integer, List(Of clsTopPnt))
    ''' <summary>
    ''' Rings in creation order; polyNum, and so each ring's number, equals its position here plus
    ''' one.
    ''' </summary>
    Protected _pList As List(Of clsTopRing)
    Protected _zNAN As Single
    ''' <summary>
    ''' Pi is derived as 4·atan(1); the angle code below uses it both to convert radians to degrees
    ''' and to wrap angles into the atan2 range.
    ''' </summary>
    Protected Pi As Double = 4 * Math.Atan(1)
    ''' <summary>
    ''' dZero and iMinusOne together form the (0, 0, -1) separator point that createPolygons writes
    ''' between rings; createTopology's point filter drops exactly such points when reading.
    ''' </summary>
    Protected dZero As Double = 0.0
    Protected iMinusOne As Short = -1
    Public Sub New()
        _nDict = New Dictionary(Of String, List(Of clsTopEdge))
        _segDict = New Dictionary(Of Integer, List(Of clsTopPnt))
        _pList = New List(Of clsTopRing)
    End Sub
    ''' <summary>
    ''' Reads the segment file and builds _segDict and _nDict. It returns minus the node count on
    ''' success, 0 for an empty file, 1000098 if the file does not exist, 1000001 if the user
    ''' cancels and 1000099 on any exception, including a truncated file or a repeated segment ID.
    ''' </summary>
    Public Function createTopology(ByVal binFileName As String, ByRef frmProg As frmRun) As Integer
        Dim fsIn As FileStream
        Dim brIn As BinaryReader
        Dim bShowProg As Boolean = False
        Try
            Dim iRes As Integer = 0
            If (System.IO.File.Exists(binFileName)) Then
                Dim iFileLen As Long
                Dim ptFile As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(binFileName)
                iFileLen = ptFile.Length
                fsIn = New FileStream(binFileName, FileMode.Open, FileAccess.Read)
                brIn = New BinaryReader(fsIn)
                Dim bytesRead As Long = 0
                Dim iProgMaxStep As Integer
                Dim iProgSteps As Integer
                Dim iCurrentBucket As Integer
                ' Progress is shown only when a form is passed; with Nothing, the progress and
                ' cancel checks are all skipped.
                If (Not frmProg Is Nothing) Then bShowProg = True
                If (bShowProg) Then
                    getProgressParam(CInt(iFileLen), iProgMaxStep, iProgSteps)
                    frmProg.initStep("Processing features", "", 0, iProgMaxStep, iProgSteps)
                    frmProg.Show()
                    Application.DoEvents()
                End If

                Dim iCurPnts As Integer
                Dim segID As Integer
                Dim ln As List(Of clsTopPnt)
                Dim x As Double
                Dim y As Double
                Dim [cType] As Short
                Dim keyStr1 As String
                Dim keyStr2 As String
                'Read file
                While bytesRead < iFileLen
                    If (bShowProg) Then
                        ' The progress percentage is snapped down to multiples of iProgSteps, so
                        ' the form refreshes and cancel is polled only per bucket: with iProgSteps
                        ' = 5 and the bucket at 10, a value of 13 does nothing, while 15 moves the
                        ' bucket to 15.
                        Dim iProgressPerc As Integer = CInt(bytesRead * 100 \ iFileLen)
                        If (iProgressPerc - iCurrentBucket >= iProgSteps) Then
                            If (frmProg.cancelPressed) Then
                                ET_WriteLogEntry("User interrupt", "constructPolygons", False)
                                Return 1000001
                            End If
                            iCurrentBucket = (iProgressPerc \ iProgSteps) * iProgSteps
                            frmProg.progressMessage = iCurrentBucket.ToString + "% processed"
                            frmProg.updateProgress("", "", iCurrentBucket)
                        End If
                    End If
                    ' Each record holds an Int32 segment ID, an Int32 point count, and then for
                    ' each point a Double x, a Double y and an Int16 type. That is 8 bytes plus 18
                    ' per point, and bytesRead sums these to stop at the end of the file.
                    segID = brIn.ReadInt32
                    iCurPnts = brIn.ReadInt32
                    bytesRead += 8 'new MFile pointer
                    ln = New List(Of clsTopPnt)
                    For i As Integer = 0 To iCurPnts - 1
                        x = brIn.ReadDouble
                        y = brIn.ReadDouble
                        [cType] = brIn.ReadInt16
                        bytesRead += 18 'new MFile pointer
                        ' A point is kept only when x and y are both non-zero and its type is not
                        ' -1, so the byte count still advances for dropped points and the file
                        ' stays in step.
                        If (x <> 0.0 And y <> 0.0 And [cType] <> -1) Then ln.Add(New clsTopPnt(x, y, [cType]))
                    Next i

                    ' Nodes are matched by the exact text of the endpoint coordinates, so two
                    ' segments meet only when their end values format to identical strings. A
                    ' segment with no kept points makes ln(0) throw, which ends the whole read
                    ' with 1000099.
                    keyStr1 = ln(0).x.ToString + "|" + ln(0).y.ToString
                    keyStr2 = ln(ln.Count - 1).x.ToString + "|" + ln(ln.Count - 1).y.ToString
                    ' Dictionary.Add throws on a segment ID already present, which sends control
                    ' to the Catch.
                    _segDict.Add(segID, ln)
                    ' Each segment yields two half-edges that point to each other: twE1 runs from
                    ' the first point to the last (edgeDirection True) and twE2 runs back the
                    ' other way. Later code reads the points forward or backward according to that
                    ' flag.
                    Dim twE1 As New clsTopEdge(keyStr1, keyStr2, segID)
                    Dim twE2 As New clsTopEdge(keyStr2, keyStr1, segID)
                    twE1.twinE = twE2
                    twE2.twinE = twE1
                    twE1.edgeDirection = True
                    twE2.edgeDirection = False
                    Dim nodeEdges As List(Of clsTopEdge)
                    ' Each half-edge is filed under the node it starts from, so a node's list
                    ' holds every edge leaving it, and the list's length is the node's degree.
                    If (_nDict.ContainsKey(keyStr1)) Then
                        nodeEdges = _nDict.Item(keyStr1)
                        nodeEdges.Add(twE1)
                    Else
                        nodeEdges = New List(Of clsTopEdge)
                        nodeEdges.Add(twE1)
                        _nDict.Add(keyStr1, nodeEdges)
                    End If
                    If (_nDict.ContainsKey(keyStr2)) Then
                        nodeEdges = _nDict.Item(keyStr2)
                        nodeEdges.Add(twE2)
                    Else
                        nodeEdges = New List(Of clsTopEdge)
                        nodeEdges.Add(twE2)
                        _nDict.Add(keyStr2, nodeEdges)
                    End If
                End While
                ' Success is reported as a non-positive number, the negated node count, keeping it
                ' apart from the positive error codes.
                iRes = -_nDict.Count
            Else
                iRes = 1000098
            End If
            Return iRes
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, "createTopology", False)
            Return 1000099
        Finally
            ' The reader, stream and progress form are released on every exit path, including the
            ' cancel return inside the loop.
            If brIn IsNot Nothing Then brIn.Close()
            If fsIn IsNot Nothing Then fsIn.Close()
            If (bShowProg) Then frmProg.Hide()
        End Try
    End Function
    ''' <summary>
    ''' Removes every chain of segments that ends at a node with only one edge. It returns -1 on
    ''' success, 1000001 on cancel and 1000099 on an exception.
    ''' </summary>
    Public Function removeDangles(ByRef frmProg As frmRun) As Integer
        Dim bShowProg As Boolean = False
        Dim listRemoved As New List(Of String)
        Try
            'Clean Dangles
            Dim iProgMaxStep As Integer
            Dim iProgSteps As Integer

            If (Not frmProg Is Nothing) Then bShowProg = True
            If (bShowProg) Then
                getProgressParam(_nDict.Count, iProgMaxStep, iProgSteps)
                frmProg.initStep("Cleaning Dangles", "", 0, iProgMaxStep, iProgSteps)
                frmProg.Show()
                Application.DoEvents()
            End If
            Dim iDictCount As Integer = 0

            ' Only the edge lists inside the dictionary values change during this loop; keys to
            ' drop are gathered in listRemoved, because removing entries from a Dictionary while
            ' enumerating it throws.
            For Each kvp As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
                If (bShowProg) Then
                    If (iDictCount Mod iProgSteps = 0) Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "constructPolygons", False)
                            Return 1000001
                        End If
                        frmProg.updateProgress("", "", iDictCount)
                    End If
                End If

                ' A node emptied earlier by a recursive removal has Count 0 and is passed over, so
                ' it is not processed twice.
                If (kvp.Value.Count = 1) Then
                    removeDangle(kvp.Key, listRemoved)
                End If
                iDictCount += 1
            Next
            ' Removing a key that is not present just returns False, so a repeated entry in
            ' listRemoved does no harm.
            For i As Integer = 0 To listRemoved.Count - 1
                _nDict.Remove(listRemoved.Item(i))
            Next i
            If (bShowProg) Then frmProg.Hide()
            Return -1
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, "removeDangles", False)
            Return 1000099
        End Try
    End Function
    ''' <summary>
    ''' Runs four passes. It orders the edges at each node by angle and links incoming to outgoing
    ''' edges, splits the resulting face cycles into rings, finds each ring's bounding box and
    ''' orientation, and attaches orientation-1 rings to a containing ring. It returns -1 on
    ''' success, 1000001 on cancel and 1000099 on an exception.
    ''' </summary>
    Public Function constructPolygons(ByRef frmProg As frmRun) As Integer
        Dim bShowProg As Boolean = False
        Dim a As Double
        Dim iProgMaxStep As Integer
        Dim iProgSteps As Integer
        Try
            Dim currentList As List(Of clsTopEdge)
            'update segments angle
            If (Not frmProg Is Nothing) Then bShowProg = True
            If (bShowProg) Then
                getProgressParam(_nDict.Count, iProgMaxStep, iProgSteps)
                frmProg.initStep("Constructing polygons - step 1", "", 0, iProgMaxStep, iProgSteps)
                frmProg.Show()
                Application.DoEvents()
            End If
            Dim iDictCount As Integer = 0
            For Each kvp1 As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
                If (bShowProg) Then
                    If (iDictCount Mod iProgSteps = 0) Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "constructPolygons", False)
                            Return 1000001
                        End If
                        frmProg.updateProgress("", "", iDictCount)
                    End If
                End If

                ' Only nodes with two or more edges get angles and nextE links in this pass; the
                ' face walk in step 2 follows nextE, so it relies on removeDangles having taken
                ' out the degree-one nodes.
                If (kvp1.Value.Count > 1) Then
                    currentList = kvp1.Value
                    Dim segPnts As List(Of clsTopPnt)
                    For Each dirE As clsTopEdge In currentList
                        segPnts = _segDict(dirE.segmentID)
                        ' A forward edge leaves the node at the segment's first point, so its
                        ' angle comes from points 0 and 1. A reverse edge leaves at the last point
                        ' and uses the last two points. In both cases, point 1 (or the
                        ' next-to-last point) decides whether the start is straight (type 0) or
                        ' lies on an arc (types 1 and 2).
                        If dirE.edgeDirection Then
                            If (segPnts(1).pType = 0) Then
                                'fitted
                                a = Math.Atan2(segPnts(1).y - segpnts(0).y,
                                                segPnts(1).x - segPnts(0).x)
                                dirE.segAngle = ((180 * a) / Pi)
                            ElseIf (segPnts(1).pType = 1) Then
                                a = Math.Atan2(segPnts(0).y - segPnts(1).y,
                                                segPnts(0).x - segPnts(1).x)
                                ' The turned angle is wrapped back into the atan2 range by taking
                                ' off a full turn, since a - 1.5π equals a + 0.5π - 2π. For
                                ' example, a chord angle of π becomes -0.5π, which is -90°.
                                If (a + 0.5 * Pi) > Pi Then
                                    a = a - 1.5 * Pi
                                Else
                                    a = a + 0.5 * Pi
                                End If
                                dirE.segAngle = ((180 * a) / Pi)
                            ElseIf (segPnts(1).pType = 2) Then
                                a = Math.Atan2(segpnts(0).y - segpnts(1).y,
                                                segpnts(0).x - segPnts(1).x)
                                If (a - 0.5 * Pi) < -Pi Then
                                    a = a + 1.5 * Pi
                                Else
                                    a = a - 0.5 * Pi
                                End If
                                dirE.segAngle = ((180 * a) / Pi)
                            End If
                        Else
                            ' For a reverse edge the node is at the last point and the chord
                            ' points the other way, so the ±90° turns for types 1 and 2 are
                            ' swapped compared with the forward case. For example, a last point at
                            ' (1,0) with the one before it at (0,0) and type 0 gives atan2(0, -1),
                            ' which is 180°.
                            If (segPnts.Item(segPnts.Count - 2).pType = 0) Then
                                'fitted
                                a = Math.Atan2(segpnts(segPnts.Count - 2).y - segPnts(segPnts.Count - 1).y,
                                                segPnts(segPnts.Count - 2).x - segPnts(segPnts.Count - 1).x)
                                dirE.segAngle = ((180 * a) / Pi)

                            ElseIf (segPnts.Item(segPnts.Count - 2).pType = 1) Then
                                'toLeft
                                a = Math.Atan2(segPnts(segPnts.Count - 1).y - segPnts(segPnts.Count - 2).y,
                                                segPnts(segPnts.Count - 1).x - segPnts(segPnts.Count - 2).x)
                                If (a - 0.5 * Pi) < -Pi Then
                                    a = a + 1.5 * Pi
                                Else
                                    a = a - 0.5 * Pi
                                End If
                                dirE.segAngle = ((180 * a) / Pi)
                            ElseIf (segPnts.Item(segPnts.Count - 2).pType = 2) Then
                                'toRight
                                a = Math.Atan2(segpnts(segpnts.Count - 1).y - segpnts(segpnts.Count - 2).y,
                                                segpnts(segpnts.Count - 1).x - segpnts(segpnts.Count - 2).x)
                                If (a + 0.5 * Pi) > Pi Then
                                    a = a - 1.5 * Pi
                                Else
                                    a = a + 0.5 * Pi
                                End If
                                dirE.segAngle = ((180 * a) / Pi)
                            End If
                        End If
                    Next
                    ' The sort orders the edges by rising segAngle, in degrees from -180 to 180.
                    Dim comparer As New angleComparer()
                    'Next step sort the neighbor edges starting from the smaller angle to the bigger
                    currentList.Sort(comparer)
                    'Construct connectivity, set up the NextE pointer among edges
                    For i As Integer = 0 To currentList.Count - 1
                        Dim currentEdge As clsTopEdge = currentList(i)
                        If (i < currentList.Count - 1) Then
                            currentEdge.twinE.nextE = currentList(i + 1)
                        Else
                            currentEdge.twinE.nextE = currentList(0)
                        End If
                    Next i
                End If
                iDictCount += 1
            Next
            If (bShowProg) Then frmProg.Hide()
            Dim bContinue As Boolean = False
            Dim polyNum As Integer = 0
            If (bShowProg) Then
                getProgressParam(_nDict.Count, iProgMaxStep, iProgSteps)
                frmProg.initStep("Constructing polygons - step 2", "", 0, iProgMaxStep, iProgSteps)
                frmProg.Show()
                Application.DoEvents()
            End If
            iDictCount = 0
            ' polyID states used here: 0 means not yet walked, -1 means walked but not (or not
            ' yet) given a ring, and a positive value is the ring number.
            For Each kvp1 As KeyValuePair(Of String, List(Of clsTopEdge)) In _nDict
                If (bShowProg) Then
                    If (iDictCount Mod iProgSteps = 0) Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "constructPolygons", False)
                            Return 1000001
                        End If
                        frmProg.updateProgress("", "", iDictCount)
                    End If
                End If
                currentList = kvp1.Value
                For Each currentEdge As clsTopEdge In currentList
                    ' Only edges never walked start a new face cycle, so each cycle is traced once
                    ' no matter which of its edges is reached first.
                    If (currentEdge.polyID = 0) Then
                        Dim tmpDirE As clsTopEdge = currentEdge
                        Dim ln As List(Of clsTopEdge)
                        bContinue = True
                        ln = New List(Of clsTopEdge)
                        ' The walk follows nextE until it comes back to the starting edge, marking
                        ' each edge -1 so that the twin test below can see which edges share a
                        ' cycle with their twin.
                        Do While bContinue
                            tmpDirE.polyID = -1
                            ln.Add(tmpDirE)
                            tmpDirE = tmpDirE.nextE
                            If (tmpDirE Is currentEdge) Then bContinue = False
                        Loop
                        Dim cList As New List(Of clsTopEdge)
                        Dim lDict As New Dictionary(Of String, List(Of clsTopEdge))
                        Dim bContDangle As Boolean = False
                        ' The cycle is split into runs of edges whose twin is not marked -1; an
                        ' edge whose twin is -1 breaks the run. For example, for e1, e2, d, d',
                        ' e3, where d and d' are twins, the run [e1, e2] is stored under e2's end
                        ' node, d and d' are skipped, and e3 starts at that node, so the run
                        ' becomes [e1, e2, e3].
                        If (ln.Count > 0) Then
                            Do While ln.Count > 0
                                tmpDirE = ln(0)
                                ' Edges skipped here keep polyID -1, so they never start another
                                ' walk and belong to no ring.
                                If (tmpDirE.twinE.polyID <> -1) Then
                                    If (bContDangle) Then
                                        'Case 1: continue an old dangle
                                        cList.Add(tmpDirE)
                                    Else
                                        'case 2: check if the current edge is the end of an old dangle
                                        'Case 3: start a new boundary
                                        If (lDict.ContainsKey(tmpDirE.twinE.n2)) Then
                                            ' tmpDirE.twinE.n2 is used as the key of the node
                                            ' where tmpDirE starts; a stored run that ended there
                                            ' is taken out and extended, not left as a separate
                                            ' ring.
                                            cList = lDict.Item(tmpDirE.twinE.n2)
                                            lDict.Remove(tmpDirE.twinE.n2)
                                            cList.Add(tmpDirE)
                                            bContDangle = True
                                        Else
                                            cList = New List(Of clsTopEdge)
                                            cList.Add(tmpDirE)
                                            bContDangle = True
                                        End If
                                    End If
                                    ln.RemoveAt(0)
                                Else
                                    ' A run that closes here is stored under the end node of its
                                    ' last edge, which is where a later run can pick it up;
                                    ' lDict.Add throws if two open runs end at the same node.
                                    If (bContDangle) Then
                                        'Case 4: end of the dangle collect the star node for the dangles
                                        lDict.Add(cList(cList.Count - 1).n2, cList)
                                        cList = New List(Of clsTopEdge)
                                        bContDangle = False
                                    End If
                                    ln.RemoveAt(0)
                                End If
                            Loop
                            'chain the dangles if needed
                            If (cList.Count > 0) Then
                                ' The run still open when the cycle ends is stored only if no run
                                ' already ends at the same node.
                                If Not lDict.ContainsKey(cList(cList.Count - 1).n2) Then
                                    lDict.Add(cList(cList.Count - 1).n2, cList)
                                End If
                            End If
                        End If
                        ' Each stored run becomes a ring: it is numbered, its edges are given that
                        ' number, and their nextE links are rewritten so the run closes on itself,
                        ' last edge back to first.
                        For Each kvpDng As KeyValuePair(Of String, List(Of clsTopEdge)) In lDict
                            cList = kvpDng.Value
                            polyNum += 1
                            _pList.Add(New clsTopRing(polyNum, cList(0)))
                            For i As Integer = 0 To cList.Count - 1
                                Dim iCurEdge As clsTopEdge = cList(i)
                                iCurEdge.polyID = polyNum
                                If (i < cList.Count - 1) Then
                                    iCurEdge.nextE = cList(i + 1)
                                Else
                                    iCurEdge.nextE = cList(0)
                                End If
                            Next i
                        Next

                    End If
                Next currentEdge
                iDictCount += 1
            Next
            If (bShowProg) Then frmProg.Hide()
            'Construct rings
            Dim uBNdPnts As List(Of clsTopPnt)
            If (bShowProg) Then
                getProgressParam(_pList.Count, iProgMaxStep, iProgSteps)
                frmProg.initStep("Constructing polygons - step 3", "", 0, iProgMaxStep, iProgSteps)
                frmProg.Show()
                Application.DoEvents()
            End If
            uBNdPnts = New List(Of clsTopPnt)
            iDictCount = 0
            Dim nExtPnts As Integer = 0
            Dim nIntPnts As Integer = 0
            Dim nUndefPnts As Integer = 0
            ' For each ring, this pass gathers its vertices, finds the bounding box and works out
            ' the ring's orientation from the turn at its northernmost vertex.
            For Each uRing As clsTopRing In _pList
                If (bShowProg) Then
                    If (iDictCount Mod iProgSteps = 0) Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "constructPolygons", False)
                            Return 1000001
                        End If
                        frmProg.updateProgress("", "", iDictCount)
                    End If
                End If
                Dim nxtDirE As clsTopEdge
                Dim uEdge As clsTopEdge
                Dim segPnts As List(Of clsTopPnt)
                uEdge = uRing.startEdge
                nxtDirE = uEdge
                uBNdPnts = New List(Of clsTopPnt)
                bContinue = True

                'this is the way to establish the ring's orientation. Looks like very simple check 
                'whether the leftmost point of the ring is to the left or to the right of the starting point of the ring 
                'establishes the orientation of the ring. 
                'apply this to the arcs 

                'Check whether an arc is anticlockwise or clockwise. Find the most right point of the arc. 
                'The most right point of the arc is always between the two extremes of the arc. 
                'But if the most right point of arc is an extreme of that arc, their relation defines 
                'the orientation of the arc (left part of the arc is convex if the most right point is the 
                'smaller extreme, otherwise is clockwise). In this case simply pass the anticlockwise arcs.

                Do While bContinue
                    ' The vertex list is built by walking the ring's closed nextE cycle. A vertex
                    ' equal to the previous one is skipped, so the shared endpoint of two
                    ' consecutive edges appears once, and arc vertices are passed to addArcPoints
                    ' with their two neighbours.
                    segPnts = _segDict(nxtDirE.segmentID)
                    If nxtDirE.edgeDirection Then
                        For i As Integer = 0 To segPnts.Count - 1
                            If uBNdPnts.Count > 0 Then
                                If (segPnts(i).x = uBNdPnts(uBNdPnts.Count - 1).x And segPnts(i).y = uBNdPnts(uBNdPnts.Count - 1).y) Then
                                    'this to prevent the duplicate vertex created by adjacent edges that have sudden direction change
                                Else
                                    If segPnts(i).pType = 0 Then
                                        uBNdPnts.Add(segpnts(i))
                                    Else
                                        'positive or negative curvature
                                        addArcPoints(uBNdPnts, segpnts(i), segpnts(i - 1), segpnts(i + 1), nxtDirE.edgeDirection)
                                    End If
                                End If
                            Else
                                If segPnts(i).pType = 0 Then
                                    uBNdPnts.Add(segpnts(i))
                                Else
                                    addArcPoints(uBNdPnts, segPnts(i), segPnts(i - 1), segPnts(i + 1), nxtDirE.edgeDirection)
                                End If
                            End If
                        Next
                    Else
                        ' Reverse edges are read from the last point to the first, so the
                        ' segment's geometry follows the direction of travel.
                        For i As Integer = segPnts.Count - 1 To 0 Step -1
                            If uBNdPnts.Count > 0 Then
                                If (segPnts(i).x = uBNdPnts(uBNdPnts.Count - 1).x And segPnts(i).y = uBNdPnts(uBNdPnts.Count - 1).y) Then
                                    'this to prevent the duplicate vertex created by adjacent edges that have sudden direction change
                                Else
                                    If segPnts(i).pType = 0 Then
                                        uBNdPnts.Add(segpnts(i))
                                    Else
                                        addArcPoints(uBNdPnts, segpnts(i), segpnts(i - 1), segPnts(i + 1), nxtDirE.edgeDirection)
                                    End If
                                End If
                            Else
                                If segPnts(i).pType = 0 Then
                                    uBNdPnts.Add(segpnts(i))
                                Else
                                    addArcPoints(uBNdPnts, segpnts(i), segPnts(i - 1), segPnts(i + 1), nxtDirE.edgeDirection)
                                End If
                            End If
                        Next
                    End If
                    nxtDirE = nxtDirE.nextE
                    If (nxtDirE Is uEdge) Then bContinue = False
                Loop
                'Removing the last vertex in case it is the same as the first vertex
                If (uBNdPnts(0).x = uBNdPnts(uBNdPnts.Count - 1).x And uBNdPnts(0).y = uBNdPnts(uBNdPnts.Count - 1).y) Then
                    ' The first edge's start repeats as the last edge's end, and dropping it
                    ' leaves each vertex once for the north search, which wraps by index.
                    uBNdPnts.RemoveAt(uBNdPnts.Count - 1)
                End If

                'Rings are simple polygon with maximum of four extreme points
                'these extremes are listed in ANTICLOCKWISE order in the list 
                'To calculate the Boundary rectangle and extent
                'find the extreme North, SOuth, Est and West points in the list
                'Once found, the extremes are the start points for ANTICLOCKISE search of the extreme
                'when an extreme point is found, to find the end point of the rectangle base, 
                'while keeping the same orientation, search for thge same coordinate
                'Once found the ring extremes, then find it's bounding box and calculate the extent area
                Dim xMax, xMin, yMax, yMin As Double
                ' The box starts from vertex 0 and is widened by every vertex; xMin, xMax, yMin
                ' and yMax are stored on the ring for the containment pre-check in findOuterRing.
                xMin = uBNdPnts(0).x
                xMax = uBNdPnts(0).x
                yMin = uBNdPnts(0).y
                yMax = uBNdPnts(0).y
                Dim segNorth As Integer = 0
                Dim cPnt As clsTopPnt
                For i As Integer = 0 To uBNdPnts.Count - 1
                    cPnt = uBNdPnts(i)
                    ' The test runs before yMax is updated and is strict, so segNorth is the first
                    ' index at the highest y. For example, with y values 0, 0, 2, 2 and 1,
                    ' segNorth is 2; if vertex 0 is the highest, it stays 0.
                    If (cPnt.y > yMax) Then segNorth = i
                    xMin = Math.Min(xMin, cPnt.x)
                    xMax = Math.Max(xMax, cPnt.x)
                    yMin = Math.Min(yMin, cPnt.y)
                    yMax = Math.Max(yMax, cPnt.y)
                Next
                'at the end segNorth represents the north extreme of the ring, now looking for W and E
                Dim inc As Integer = segNorth
                ' The loop walks back from the north vertex, wrapping at the start, past vertices
                ' at the same height, and stops at the first one with a different y or after a
                ' full circle. With y values 0, 0, 2, 2 and 1, it stops at index 1.
                Do
                    inc = inc - 1
                    If (inc < 0) Then inc = uBNdPnts.Count() - 1
                Loop While (uBNdPnts(segNorth).y = uBNdPnts(inc).y) And (inc <> segNorth)
                ' The same search goes forward with modulo wrap; with y values 0, 0, 2, 2 and 1,
                ' it passes index 3, which has the same y, and stops at index 4.
                Dim incE As Integer = segNorth
                Do
                    incE = (incE + 1) Mod uBNdPnts.Count
                Loop While (uBNdPnts(segNorth).y = uBNdPnts(incE).y) And (incE <> segNorth)
                uRing.xMin = xMin
                uRing.xMax = xMax
                uRing.yMin = yMin
                uRing.yMax = yMax
                ' When both searches land on one vertex, for example a ring with only two distinct
                ' heights, the forward neighbour is moved back one so that orientation gets
                ' different points.
                If inc = incE Then
                    incE = incE - 1
                    If incE < 0 Then incE = uBNdPnts.Count - 1
                End If
                ' The orientation of the turn previous, then north, then next decides the ring
                ' type: 1 marks a ring that step 4 treats as a hole, and -1 marks a ring that
                ' createPolygons writes as an outer boundary.
                Dim iOriented As Integer = orientation(uBNdPnts(inc), uBNdPnts(segNorth), uBNdPnts(incE))
                uRing.ringOrientation = iOriented
                If (iOriented = 1) Then
                    nExtPnts += 1
                ElseIf (iOriented = -1) Then
                    nIntPnts += 1
                Else
                    nUndefPnts += 1
                End If
                iDictCount += 1
            Next
            If (bShowProg) Then frmProg.Hide()
            If (bShowProg) Then
                getProgressParam(_pList.Count, iProgMaxStep, iProgSteps)
                frmProg.initStep("Constructing polygons - step 4", "", 0, iProgMaxStep, iProgSteps)
                frmProg.Show()
                Application.DoEvents()
            End If
            Dim mainList As clsTopRing
            iDictCount = 0
            Dim totHoles As Integer = 0
            Dim totFound As Integer = 0

            ' Every ring with orientation 1 is offered to findOuterRing, which records it in the
            ' innerRingList of the first containing ring it finds. Rings of any other orientation
            ' are left as they are.
            For Each aRing As clsTopRing In _pList
                If (bShowProg) Then
                    If (iDictCount Mod iProgSteps = 0) Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "constructPolygons", False)
                            Return 1000001
                        End If
                        frmProg.updateProgress("", "", iDictCount)
                    End If
                End If
                If (aRing.ringOrientation = 1) Then
                    mainList = findOuterRing(aRing)
                    totHoles += 1
                    If (Not mainList Is Nothing) Then totFound += 1
                End If
                iDictCount += 1
            Next
            If (bShowProg) Then frmProg.Hide()
            Return -1
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, "constructPolygons", False)
            Return 1000099
        End Try
    End Function
    ''' <summary>
    ''' Writes the outer rings with their holes to outFileName. The file has an Int32 count of rings
    ''' with orientation -1, then for each one an Int32 point count followed by x, y and pType for
    ''' each point. It returns -1 on success, 1000001 on cancel and 1000099 on an exception inside
    ''' the Try.
    ''' </summary>
    Public Function createPolygons(ByVal outFileName As String, ByRef frmProg As frmRun) As Integer
        Dim bIsClosed As Boolean
        ' The file is opened before the Try, so if opening fails the exception reaches the caller
        ' and 1000099 is not returned; once opened, the Finally closes it on every exit.
        Dim binWriter As New BinaryWriter(File.Open(outFileName, FileMode.Create))
        Dim uBNdPnts As List(Of clsTopPnt)
        Dim uHNdPnts As List(Of clsTopPnt)
        uBNdPnts = New List(Of clsTopPnt)
        uHNdPnts = New List(Of clsTopPnt)
        Dim bContinue As Boolean = False
        Dim nOuter As Integer = 0
        Dim bShowProg As Boolean = False
        Try
            ' The header count is worked out first and covers exactly the rings written in the
            ' loop below, those with orientation -1.
            For Each uRing As clsTopRing In _pList
                If (uRing.ringOrientation = -1) Then nOuter = nOuter + 1
            Next
            binWriter.Write(nOuter)

            Dim iProgMaxStep As Integer
            Dim iProgSteps As Integer

            If (Not frmProg Is Nothing) Then bShowProg = True
            If (bShowProg) Then
                getProgressParam(_pList.Count, iProgMaxStep, iProgSteps)
                frmProg.initStep("Constructing polygons - step 5", "", 0, iProgMaxStep, iProgSteps)
                frmProg.Show()
                Application.DoEvents()
            End If
            Dim iDictCount As Integer = 0
            Dim nPoly As Integer = 0
            Dim nxtDirE As clsTopEdge
            Dim uEdge As clsTopEdge
            Dim segPnts As List(Of clsTopPnt)
            For Each uRing As clsTopRing In _pList
                If (bShowProg) Then
                    If (iDictCount Mod iProgSteps = 0) Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "createPolygons", False)
                            Return 1000001
                        End If
                        frmProg.updateProgress("", "", iDictCount)
                    End If
                End If
                uHNdPnts.Clear()
                uBNdPnts.Clear()
                ' Only outer rings are written; holes appear only through an outer ring's
                ' innerRingList, so a hole that findOuterRing could not place is left out of the
                ' file.
                If uRing.ringOrientation = -1 Then
                    uEdge = uRing.startEdge
                    nxtDirE = uEdge
                    bContinue = True
                    bIsClosed = False
                    Do While bContinue
                        segPnts = _segDict(nxtDirE.segmentID)
                        ' The outer boundary is collected in walk order, skipping repeated
                        ' consecutive vertices; arc vertices keep their type here, where step 3
                        ' expanded them with addArcPoints.
                        If nxtDirE.edgeDirection Then
                            For i As Integer = 0 To segPnts.Count - 1
                                If uBNdPnts.Count > 0 Then
                                    If (segPnts(i).x = uBNdPnts(uBNdPnts.Count - 1).x And segPnts(i).y = uBNdPnts(uBNdPnts.Count - 1).y) Then
                                        'this to prevent the duplicate vertex created by adjacent edges that have sudden direction change
                                    Else
                                        uBndPnts.Add(segPnts(i))
                                        If segPnts(i).pType <> 0 Then bIsClosed = True
                                    End If
                                Else
                                    uBNdPnts.Add(segPnts.Item(i))
                                    If segPnts(i).pType <> 0 Then bIsClosed = True
                                End If
                            Next
                        Else
                            ' When a segment is read backwards, its arc vertices swap type 1 and
                            ' type 2, since the curve bends the other way relative to the
                            ' direction of travel; a point of any other non-zero type is dropped.
                            For i As Integer = segPnts.Count - 1 To 0 Step -1
                                If uBNdPnts.Count > 0 Then
                                    If (segPnts(i).x = uBNdPnts(uBNdPnts.Count - 1).x And segPnts(i).y = uBNdPnts(uBNdPnts.Count - 1).y) Then
                                        'this to prevent the duplicate vertex created by adjacent edges that have sudden direction change
                                    Else
                                        If (segPnts(i).pType <> 0) Then
                                            bIsClosed = True
                                            If segPnts(i).pType = 1 Then
                                                Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 2)
                                                uBNdPnts.Add(dPoint)
                                            ElseIf segPnts(i).pType = 2 Then
                                                Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 1)
                                                uBNdPnts.Add(dPoint)
                                            End If
                                        Else
                                            uBNdPnts.Add(segPnts(i))
                                        End If
                                    End If
                                Else
                                    If (segPnts(i).pType <> 0) Then
                                        bIsClosed = True
                                        If segPnts(i).pType = 1 Then
                                            Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 2)
                                            uBNdPnts.Add(dPoint)
                                        ElseIf segPnts(i).pType = 2 Then
                                            Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 1)
                                            uBNdPnts.Add(dPoint)
                                        End If
                                    Else
                                        uBNdPnts.Add(segPnts(i))
                                    End If
                                End If
                            Next
                        End If
                        nxtDirE = nxtDirE.nextE
                        If (nxtDirE Is uEdge) Then bContinue = False
                    Loop
                    For i As Integer = 0 To uBNdPnts.Count - 1
                        uHNdPnts.Add(uBNdPnts.Item(i))
                    Next
                    ' A (0, 0, -1) point closes the outer boundary, and one follows each inner
                    ' ring too, so a reader can split a record back into rings.
                    uHNdPnts.Add(New clsTopPnt(dZero, dZero, iMinusOne))
                    'cycle on the inner rings
                    If (uRing.innerRingList.Count > 0) Then
                        For Each uInringOfUring As clsTopRing In uRing.innerRingList
                            uBndPnts.Clear()
                            bIsClosed = False
                            uEdge = uInringOfUring.startEdge
                            nxtDirE = uEdge
                            bContinue = True
                            Do While bContinue
                                segPnts = _segDict(nxtDirE.segmentID)
                                If (nxtDirE.edgeDirection) Then
                                    For i As Integer = 0 To segPnts.Count - 1
                                        If uBNdPnts.Count > 0 Then
                                            If (segPnts(i).x = uBNdPnts.Item(uBNdPnts.Count - 1).x And segPnts(i).y = uBNdPnts.Item(uBNdPnts.Count - 1).y) Then
                                                'this to prevent the duplicate vertex created by adjacent edges that have sudden direction change

                                            Else
                                                uBnDPnts.Add(segPnts(i))
                                                If segPnts(i).pType <> 0 Then bIsClosed = True
                                            End If
                                        Else
                                            uBnDPnts.Add(segPnts(i))
                                            If segPnts(i).pType <> 0 Then bIsClosed = True
                                        End If
                                    Next
                                Else
                                    For i As Integer = segPnts.Count - 1 To 0 Step -1
                                        If (uBNdPnts.Count > 0) Then
                                            If (segPnts(i).x = uBNdPnts.Item(uBNdPnts.Count - 1).x And segPnts(i).y = uBNdPnts.Item(uBNdPnts.Count - 1).y) Then
                                            Else
                                                If (segPnts(i).pType <> 0) Then
                                                    bIsClosed = True
                                                    If segPnts(i).pType = 1 Then
                                                        Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 2)
                                                        uBNdPnts.Add(dPoint)
                                                    ElseIf segPnts(i).pType = 2 Then
                                                        Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 1)
                                                        uBNdPnts.Add(dPoint)
                                                    End If
                                                Else
                                                    uBnDPnts.Add(segPnts(i))
                                                End If
                                            End If
                                        Else
                                            If (segPnts(i).pType <> 0) Then
                                                bIsClosed = True
                                                If segPnts(i).pType = 1 Then
                                                    Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 2)
                                                    uBNdPnts.Add(dPoint)
                                                ElseIf segPnts(i).pType = 2 Then
                                                    Dim dPoint As New clsTopPnt(segPnts(i).x, segPnts(i).y, 1)
                                                    uBNdPnts.Add(dPoint)
                                                End If
                                            Else
                                                uBnDPnts.Add(segPnts(i))
                                            End If
                                        End If
                                    Next

                                End If
                                nxtDirE = nxtDirE.nextE
                                If (nxtDirE Is uEdge) Then bContinue = False
                            Loop
                            For i As Integer = 0 To uBNdPnts.Count - 1
                                uHNdPnts.Add(uBNdPnts.Item(i))
                            Next
                            uHNdPnts.Add(New clsTopPnt(dZero, dZero, iMinusOne))
                        Next
                    End If

                    ' One more separator ends the record, so a polygon with no holes ends in two
                    ' separators in a row.
                    uHNdPnts.Add(New clsTopPnt(dZero, dZero, iMinusOne))
                    ' The written count includes the separator points, not just the vertices.
                    binWriter.Write(uHNdPnts.Count)
                    For i As Integer = 0 To uHNdPnts.Count - 1
                        binWriter.Write(uHNdPnts(i).x)
                        binWriter.Write(uHNdPnts(i).y)
                        binWriter.Write(uHNdPnts(i).pType)
                    Next
                    nPoly += 1
                End If
                iDictCount += 1
            Next
            If (bShowProg) Then frmProg.Hide()
            Return -1
        Catch ex As Exception
            ET_WriteLogEntry(ex.Message, "CreatePolygons", False)
            Return 1000099
        Finally
            binWriter.Close()
        End Try
    End Function
    ''' <summary>
    ''' Takes out the one edge at remKey and its twin at the far node, drops the segment's geometry
    ''' and records remKey for later removal. It then recurses while the far node is left with one
    ''' edge. For example, with A–B–C where C has three edges, A is removed, then B, and C keeps
    ''' two. It returns False if a lookup or removal throws.
    ''' </summary>
    Private Function removeDangle(ByRef remKey As String, ByRef remKeyList As List(Of String)) As Boolean
        Try
            Dim refKeyL As List(Of clsTopEdge) = _nDict(remKey)
            Dim ineghborE As clsTopEdge = refKeyL.Item(0)
            Dim twinE As clsTopEdge = ineghborE.twinE
            Dim iSeg As Integer = ineghborE.segmentID
            Dim neighborKeyL As List(Of clsTopEdge)
            ' twinE.n1 gives the key under which the twin is filed, which is the other end of the
            ' dangling segment.
            Dim neighborKey As String = twinE.n1
            neighborKeyL = _nDict(neighborKey)
            'line to remove dangle from neighbor nodes dictionary
            refKeyL.Remove(ineghborE)
            'line to remove dangle twin edge from neighbor nodes dictionary
            neighborKeyL.Remove(twinE)  'remove the dangle
            _segDict.Remove(iSeg)
            remKeyList.Add(remKey)
            ' The dictionary entries themselves are kept; only their edge lists shrink, because
            ' the caller is still enumerating _nDict.
            If neighborKeyL.Count = 1 Then
                removeDangle(neighborKey, remKeyList)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds the orientation -1 ring that contains holeRing and adds the hole to that ring's
    ''' innerRingList. It returns that ring, or Nothing when no candidate holds the test point or an
    ''' exception occurs.
    ''' </summary>
    Private Function findOuterRing(ByRef holeRing As clsTopRing) As clsTopRing
        Dim mainRing As clsTopRing = Nothing
        Dim oList As New List(Of clsTopRing)
        Dim bCh As Boolean = False
        Try
            For Each uRing As clsTopRing In _pList
                ' As a quick pre-check, a ring is a candidate only when its bounding box strictly
                ' encloses the hole's box on all four sides; a shared edge coordinate excludes it.
                If (uRing.ringOrientation = -1) Then
                    If (uRing.xMin < holeRing.xMin And uRing.xMax > holeRing.xMax And uRing.yMin < holeRing.yMin And uRing.yMax > holeRing.yMax) Then
                        'the ring might be inside the hole, insert it in the list
                        bCh = False
                        ' A candidate is inserted ahead of any listed ring with a larger
                        ' extentArea and is appended when none is larger, so that smaller extents
                        ' are tried first.
                        For i As Integer = 0 To oList.Count - 1
                            If (uRing.extentArea < olist(i).extentArea) Then
                                'lista di rings, ordinata in base alla grandezza del boundary extent del ring, 
                                'Il ring più interno avrà il boundary extent più piccolo 
                                olist.Insert(i, uring)
                                bCh = True
                            End If
                        Next
                        If bCh = False Then olist.Add(uring)
                    End If
                End If
            Next
            'at this point in the oList we should find the possible rings which include the hole
            'the first ring, in the order, it should be the real one
            'take the ring and test if it contains the points of the outer ring of the hole, not only 
            'the extent in some cases. More than one ring might have more that overlapping extents
            Dim ctP As clsTopPnt

            'first find a point in the outer ring of the hole to be tested as internal point of the ring candidate
            ctP = _segDict(holeRing.startEdge.segmentID).Item(0)
            ' The test point is the first stored point of the hole's start segment, and the first
            ' candidate whose contains accepts it becomes the parent.
            For Each uRing As clsTopRing In oList
                If (uRing.contains(ctP, _segDict)) Then
                    mainRing = uRing
                    mainRing.innerRingList.Add(holeRing)
                    Exit For
                End If
            Next

            ' Only the first containing ring receives the hole; the loop exits as soon as it finds
            ' one.
            Return mainRing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Orders edges by rising segAngle so that constructPolygons can link the edges around a node.
    ''' </summary>
    Friend Class angleComparer
        Implements IComparer(Of clsTopEdge)
        ''' <summary>
        ''' Equal angles compare as 0, and List.Sort is not stable, so edges leaving a node at the
        ''' same angle end up in no fixed order.
        ''' </summary>
        Function Compare(e1 As clsTopEdge, e2 As clsTopEdge) As Integer Implements IComparer(Of clsTopEdge).Compare
            If (e1.segAngle = e2.segAngle) Then
                Return 0
            ElseIf (e1.segAngle < e2.segAngle) Then
                Return -1
            Else
                Return 1
            End If
        End Function
    End Class

End Class
