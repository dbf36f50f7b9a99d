' Finds the parts of a half-edge TIN that are cut off from the main area and from the sliver
' regions, traces each part's boundary and writes it as coordinate rings to a binary file; also
' threads a marked segment between two vertices through the triangulation, adding vertices where
' it must. wPolygonGaps works in stages over the shared triangle list, using each triangle's inDA
' field as a region label and each half-edge's edgeType first as a barrier and later as a boundary
' stamp. insertSegment stamps the half-edges it lays along the segment through their index field,
' collects them in the caller's list, and flips unmarked edges around each vertex it adds
' according to an in-circle test. Both treat the vertex numbers held in half-edges as one-based
' indexes into _vList. Both report failure through ET_WriteLogEntry and a numeric result rather
' than by throwing.
Imports System.IO

Partial Public Class clsTin

    ''' <summary>
    ''' Returns minus the number of polygons written (0 when none), -101 when the user cancels
    ''' through the progress form, or -99 on any exception. With frmProg Nothing, no progress is
    ''' shown and no cancel is polled. The triangles' inDA labels and the edgeType of traced
    ''' boundary edges are changed as a side effect.
    ''' </summary>
    Public Function wPolygonGaps(ByVal outFileName As String, ByRef frmProg As BriveLia.frmRun) As Integer
        'This function looks for holes in the TIN without islands in the holes.
        'Such holes occur in polygon TINs that are missing interior polygons. 
        'The outer polygons have been snapped and sliver polygons removed.
        'Each hole found is written as a polygon to the output file.
        Dim ringNo As Integer
        Dim displayProgress As Boolean
        Dim writer As BinaryWriter = Nothing

        ringNo = 0
        displayProgress = False

        Try
            If Not (frmProg Is Nothing) Then displayProgress = True
            If displayProgress Then
                frmProg.initStep("Cleaning Gaps - step 1 of 5", "Processing", 1, 5, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            Dim candidates As List(Of clsTriangle)
            Dim candidate As clsTriangle

            Dim vertex As clsVertex

            Dim v As Integer
            Dim cEdgeMarker As Integer
            Dim inRing As Boolean
            Dim vert As Integer
            Dim i As Integer
            Dim gapCount As Integer
            Dim ringKey As Integer
            Dim edgeMarker As Integer
            Dim firstVert As Integer
            Dim pRing As List(Of clsHEdge)
            Dim ringList As Dictionary(Of Integer, List(Of clsHEdge))
            Dim v1 As clsVertex
            Dim tVertexes As Boolean

            'Mark as not In any DA
            For i = 0 To _tList.Count - 1
                ' Every triangle starts at 0, the only label the flood fills below spread into, so
                ' a triangle labelled -1, -2 or a positive marker is never relabelled by a later
                ' fill.
                _tList(i).inDA = 0
            Next
            'Build the first region
            candidates = New List(Of clsTriangle)
            ' The seed is the triangle that the he of _vList(1) belongs to; the main region is
            ' everything reachable from it without crossing a half-edge whose edgeType is nonzero
            ' on either side.
            vertex = _vList(1)
            candidate = vertex.he.triangle
            candidates.Add(candidate)
            candidate.inDA = -1
            ' Breadth-first flood fill: candidates is a queue whose head is processed and removed,
            ' and each neighbour is labelled when queued, so no triangle is queued twice. Only the
            ' three half-edges of the current triangle are examined.
            While (candidates.Count > 0)
                ' Hull half-edges have no twin and are skipped.
                If candidate.he.twinHE IsNot Nothing Then
                    If candidate.he.edgeType = 0 And candidate.he.twinHE.edgeType = 0 And candidate.he.twinHE.triangle.inDA = 0 Then
                        candidate.he.twinHE.triangle.inDA = -1
                        candidates.Add(candidate.he.twinHE.triangle)
                    End If
                End If
                If candidate.he.nextHE.twinHE IsNot Nothing Then
                    If candidate.he.nextHE.edgeType = 0 And candidate.he.nextHE.twinHE.edgeType = 0 And candidate.he.nextHE.twinHE.triangle.inDA = 0 Then
                        candidate.he.nextHE.twinHE.triangle.inDA = -1
                        candidates.Add(candidate.he.nextHE.twinHE.triangle)
                    End If
                End If
                If candidate.he.nextHE.nextHE.twinHE IsNot Nothing Then
                    If candidate.he.nextHE.nextHE.edgeType = 0 And candidate.he.nextHE.nextHE.twinHE.edgeType = 0 And candidate.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                        candidate.he.nextHE.nextHE.twinHE.triangle.inDA = -1
                        candidates.Add(candidate.he.nextHE.nextHE.twinHE.triangle)
                    End If
                End If
                candidates.RemoveAt(0)
                ' When the queue empties, candidate keeps the last triangle, but the loop ends
                ' anyway.
                If candidates.Count > 0 Then candidate = candidates.Item(0)
            End While
            If displayProgress Then frmProg.Hide()

            If displayProgress Then
                ' Cancel is only polled between stages, so a stage that has started always runs to
                ' its end.
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wPolygonGaps", False)
                    wPolygonGaps = -101 'User cancelled
                    Exit Function
                End If
                frmProg.updateProgress("Cleaning Gaps - step 2 of 5", "", 2)
            End If

            'Then build regions around the sliver polygons
            gapCount = 0
            ' Step 2 labels -2 each still-unlabelled region that contains a triangle with at least
            ' one positive edgeType; the fill spreads over the whole connected region, so regions
            ' with no such triangle stay 0 for step 3.
            For v = 0 To _tList.Count - 1
                If _tList.Item(v).inDA = 0 Then
                    If _tList(v).he.edgeType > 0 Or _tList(v).he.nextHE.edgeType > 0 Or _tList(v).he.nextHE.nextHE.edgeType > 0 Then
                        candidate = _tList(v)
                        candidates.Clear()
                        candidates.Add(candidate)
                        candidate.inDA = -2
                        While (candidates.Count > 0)
                            If candidate.he.edgeType = 0 And candidate.he.twinHE.edgeType = 0 And candidate.he.twinHE.triangle.inDA = 0 Then
                                candidate.he.twinHE.triangle.inDA = -2
                                candidates.Add(candidate.he.twinHE.triangle)
                            End If
                            If candidate.he.nextHE.edgeType = 0 And candidate.he.nextHE.twinHE.edgeType = 0 And candidate.he.nextHE.twinHE.triangle.inDA = 0 Then
                                candidate.he.nextHE.twinHE.triangle.inDA = -2
                                candidates.Add(candidate.he.nextHE.twinHE.triangle)
                            End If
                            If candidate.he.nextHE.nextHE.edgeType = 0 And candidate.he.nextHE.nextHE.twinHE.edgeType = 0 And candidate.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                                candidate.he.nextHE.nextHE.twinHE.triangle.inDA = -2
                                candidates.Add(candidate.he.nextHE.nextHE.twinHE.triangle)
                            End If
                            candidates.RemoveAt(0)
                            If candidates.Count > 0 Then candidate = candidates.Item(0)
                        End While
                    End If
                End If
                gapCount = gapCount + 1
            Next
            If displayProgress Then frmProg.Hide()

            If displayProgress Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wPolygonGaps", False)
                    wPolygonGaps = -101 'User cancelled
                    Exit Function
                End If
                frmProg.updateProgress("Cleaning Gaps - step 3 of 5", "", 3)
            End If

            'Now start building regions around triangle outside the data area
            edgeMarker = 3
            gapCount = 0
            For v = 0 To _tList.Count - 1
                If _tList.Item(v).inDA = 0 Then
                    candidate = _tList(v)
                    candidates.Clear()
                    candidates.Add(candidate)
                    candidate.inDA = edgeMarker
                    While (candidates.Count > 0)
                        If candidate.he.edgeType = 0 And candidate.he.twinHE.edgeType = 0 And candidate.he.twinHE.triangle.inDA = 0 Then
                            candidate.he.twinHE.triangle.inDA = edgeMarker
                            candidates.Add(candidate.he.twinHE.triangle)
                        End If
                        If candidate.he.nextHE.edgeType = 0 And candidate.he.nextHE.twinHE.edgeType = 0 And candidate.he.nextHE.twinHE.triangle.inDA = 0 Then
                            candidate.he.nextHE.twinHE.triangle.inDA = edgeMarker
                            candidates.Add(candidate.he.nextHE.twinHE.triangle)
                        End If
                        If candidate.he.nextHE.nextHE.edgeType = 0 And candidate.he.nextHE.nextHE.twinHE.edgeType = 0 And candidate.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                            candidate.he.nextHE.nextHE.twinHE.triangle.inDA = edgeMarker
                            candidates.Add(candidate.he.nextHE.nextHE.twinHE.triangle)
                        End If
                        candidates.RemoveAt(0)
                        If candidates.Count > 0 Then candidate = candidates.Item(0)
                    End While
                    edgeMarker = edgeMarker + 1
                End If
                gapCount = gapCount + 1
            Next
            If displayProgress Then frmProg.Hide()

            If displayProgress Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wPolygonGaps", False)
                    wPolygonGaps = -101 'User cancelled
                    Exit Function
                End If
                frmProg.updateProgress("Cleaning Gaps - step 4 of 5", "", 4)
            End If

            'Now generate polygons for all the regions we created
            Dim edge As clsHEdge
            Dim nextEdge As clsHEdge
            Dim prevEdge As clsHEdge
            Dim twin As clsHEdge
            Dim continueSlithering As Boolean
            Dim badLoop As Integer

            pRing = New List(Of clsHEdge)
            edge = Nothing
            nextEdge = Nothing
            prevEdge = Nothing
            twin = Nothing
            continueSlithering = False
            cEdgeMarker = 0

            ' FileMode.Create replaces any existing file. The file opens with one Int32 header,
            ' the last marker handed out: 4 in the example above, or 2 when there are no gaps. It
            ' is not the number of polygons, which the return value gives.
            writer = New BinaryWriter(File.Open(outFileName, FileMode.Create))
            writer.Write(edgeMarker - 1)
            gapCount = 0
            For vert = 0 To _tList.Count - 1
                ' Triangles that use any vertex numbered 4 or lower never seed a polygon, though
                ' the growth loop may still absorb them into one.
                If _tList(vert).he.v2 > 4 And _tList(vert).he.nextHE.v2 > 4 And _tList(vert).he.nextHE.nextHE.v2 > 4 Then
                    ' The first gap triangle met seeds the boundary: pRing holds its three
                    ' half-edges in cycle order, and it is relabelled -2 so it cannot seed again.
                    ' Triangles absorbed during growth are relabelled -2 as well, so they do not
                    ' start a second polygon for the same gap.
                    If _tList(vert).inDA > 0 Then
                        candidate = _tList(vert)
                        edgeMarker = candidate.inDA
                        pRing = New List(Of clsHEdge)
                        pRing.Add(candidate.he)
                        pRing.Add(candidate.he.nextHE)
                        pRing.Add(candidate.he.nextHE.nextHE)
                        ' Growth begins at the seed's third half-edge.
                        i = 2
                        candidate.inDA = -2
                        continueSlithering = True
                    End If
                    ' continueSlithering is False here unless a seed was just set, because it
                    ' starts False and the growth loop only exits once it turns False.
                    If continueSlithering Then
                        badLoop = 0
                        ' pRing is kept as a closed chain of consecutive half-edges, each
                        ' belonging to an absorbed triangle. When the triangle across the edge at
                        ' i is an unabsorbed part of this gap, it is merged in: the edge is
                        ' replaced by the twin's other two half-edges, and any chain neighbour
                        ' that is the twin of one of them is dropped because it is now interior.
                        ' Otherwise i moves on, wrapping from the last entry to 0.
                        Do While continueSlithering
                            edge = pRing(i)
                            If edge.twinHE.triangle.inDA = edgeMarker Then
                                twin = pRing(i).twinHE
                                candidate = twin.triangle
                                If candidate.inDA = edgeMarker Then
                                    If i > 0 Then
                                        ' The previous chain edge is the reverse of twin.nextHE,
                                        ' so both vanish: the slot takes twin.nextHE.nextHE, the
                                        ' previous entry is removed, and i drops by one to keep
                                        ' pointing at the same slot.
                                        If pRing(i - 1).twinHE Is twin.nextHE Then
                                            pRing(i) = twin.nextHE.nextHE
                                            pRing.RemoveAt(i - 1)
                                            i = i - 1
                                        Else
                                            ' twin.nextHE takes the slot, and twin.nextHE.nextHE
                                            ' either cancels against the following chain edge or
                                            ' is inserted right after the slot.
                                            pRing(i) = twin.nextHE
                                            If i = pRing.Count - 1 Then
                                                ' At the end of the list the following edge is
                                                ' pRing(0); removing it shifts every entry down by
                                                ' one, hence i - 1.
                                                nextEdge = pRing(0)
                                                If twin.nextHE.nextHE.twinHE Is nextEdge Then
                                                    pRing.Remove(nextEdge)
                                                    i = i - 1
                                                Else
                                                    ' For pRing [a, b, c] with i = 2 and no
                                                    ' cancellation, c is replaced and the third
                                                    ' half-edge goes in at index 3, giving four entries
                                                    ' with i = 3.
                                                    i = i + 1
                                                    pRing.Insert(i, twin.nextHE.nextHE)
                                                End If
                                            Else
                                                nextEdge = pRing(i + 1)
                                                If twin.nextHE.nextHE.twinHE Is nextEdge Then
                                                    pRing.Remove(nextEdge)
                                                Else
                                                    i = i + 1
                                                    pRing.Insert(i, twin.nextHE.nextHE)
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' With i = 0 the previous chain edge is the last entry;
                                        ' removing it does not shift index 0, so i is unchanged.
                                        If pRing(pRing.Count - 1).twinHE Is twin.nextHE Then
                                            pRing(i) = twin.nextHE.nextHE
                                            pRing.RemoveAt(pRing.Count - 1)
                                        Else
                                            pRing(i) = twin.nextHE
                                            If i = pRing.Count - 1 Then
                                                nextEdge = pRing(0)
                                                If twin.nextHE.nextHE.twinHE Is nextEdge Then
                                                    pRing.Remove(nextEdge)
                                                    i = i - 1
                                                Else
                                                    i = i + 1
                                                    pRing.Insert(i, twin.nextHE.nextHE)
                                                End If
                                            Else
                                                nextEdge = pRing(i + 1)
                                                If twin.nextHE.nextHE.twinHE Is nextEdge Then
                                                    pRing.Remove(nextEdge)
                                                Else
                                                    i = i + 1
                                                    pRing.Insert(i, twin.nextHE.nextHE)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' An absorption clears the count of fruitless steps and
                                    ' relabels the triangle -2 so it cannot be absorbed again.
                                    badLoop = 0
                                    candidate.inDA = -2
                                Else
                                    If i = pRing.Count - 1 Then
                                        i = 0
                                    Else
                                        i = i + 1
                                    End If
                                End If
                            Else
                                If i = pRing.Count - 1 Then
                                    i = 0
                                Else
                                    i = i + 1
                                End If
                                ' badLoop counts consecutive steps that absorbed nothing. Growth
                                ' stops when it exceeds the chain length, meaning a full lap found
                                ' nothing to add. A 3-edge chain with no absorbable neighbour
                                ' stops after the fourth step.
                                badLoop = badLoop + 1
                            End If
                            ' adding this logic to avoid this getting into a loop
                            ' shouldn't be, I think, if the logic is correct but I
                            ' can't quite determine that
                            If badLoop > pRing.Count Then continueSlithering = False
                        Loop

                        ' Each boundary half-edge is stamped with the gap marker in edgeType and
                        ' keeps that stamp after the function returns. An edge whose twin carries
                        ' the same marker lies on the boundary in both directions, and such pairs
                        ' split the chain into runs below.
                        For i = 0 To pRing.Count - 1
                            edge = pRing.Item(i)
                            edge.edgeType = edgeMarker
                        Next
                        'Now have a polygon - add it to the file writer
                        Dim ring As List(Of clsHEdge)
                        ring = New List(Of clsHEdge)
                        ' Consecutive edges whose twin lacks the marker form a run, and an edge
                        ' whose twin has it closes the current run. Runs are stored in ringList
                        ' keyed by the vertex their last edge ends at. edge.twinHE.v2 is the
                        ' vertex an edge starts from, so a new run starting where a stored run
                        ' ends is appended to that run.
                        ringList = New Dictionary(Of Integer, List(Of clsHEdge))
                        inRing = False
                        If pRing.Count > 0 Then
                            ' Example: for the chain e1 e2 x y e3, where y is x reversed, e1 e2 is
                            ' stored under the vertex where x starts. x and y are dropped, and e3,
                            ' which starts from that same vertex, is appended to the stored run.
                            Do While pRing.Count > 0
                                edge = pRing.Item(0)
                                If edge.twinHE.edgeType <> edgeMarker Then
                                    If inRing Then
                                        ring.Add(edge)
                                    Else
                                        If ringList.ContainsKey(edge.twinHE.v2) Then
                                            'Reuse the existing ring to allow for multiple segments without a stop at the same vertex
                                            ring = ringList(edge.twinHE.v2)
                                            ringList.Remove(edge.twinHE.v2)
                                            ring.Add(edge)
                                            inRing = True
                                        Else
                                            ring = New List(Of clsHEdge)
                                            ring.Add(edge)
                                            inRing = True
                                        End If
                                    End If
                                    pRing.RemoveAt(0)
                                Else
                                    If inRing Then
                                        ringList.Add(ring.Item(ring.Count - 1).v2, ring)
                                        ring = New List(Of clsHEdge)
                                        inRing = False
                                    End If
                                    pRing.RemoveAt(0)
                                End If
                            Loop
                            ' The run still open when the chain is used up is stored as well. If
                            ' another run already ends at the same vertex, it is only reported to
                            ' the debug output and is not written.
                            If ring.Count > 0 Then
                                If ringList.ContainsKey(ring.Item(ring.Count - 1).v2) Then
                                    Debug.Print("Error adding ring - key=" & ring.Item(ring.Count - 1).v2)
                                    Debug.Print("Coords=" & _vList.Item(ring.Item(ring.Count - 1).v2 - 1).x & "," & _vList.Item(ring.Item(ring.Count - 1).v2 - 1).y)
                                Else
                                    ringList.Add(ring.Item(ring.Count - 1).v2, ring)
                                End If
                            End If
                        End If
                        'Now add rings from the ringList to the output file
                        firstVert = 0
                        v1 = Nothing
                        tVertexes = False
                        ringKey = 0
                        ' With several runs, the run to write first is chosen. Starting from the
                        ' first key enumerated, it moves to any other run that passes through the
                        ' current key's vertex, as vertexInRing decides, and repeats until that
                        ' vertex lies on no other run. tVertexes is True after that search, so
                        ' only the first entry is followed before the loop exits.
                        If ringList.Count > 1 Then
                            For Each kvp As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringList
                                firstVert = kvp.Key
                                Do Until tVertexes
                                    v1 = _vList.Item(firstVert - 1)
                                    tVertexes = True
                                    For Each kvp2 As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringList
                                        If kvp2.Key <> firstVert Then
                                            ring = kvp2.Value
                                            If vertexInRing(v1, ring) Then
                                                firstVert = kvp2.Key
                                                tVertexes = False
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Loop
                                If tVertexes Then Exit For
                            Next
                        End If
                        ' ringKey counts the coordinate pairs this polygon writes: each run's
                        ' vertices plus one _dZero pair after it, plus one closing _dZero pair.
                        ' Runs of 5 and 3 edges give 6 + 4 + 1 = 11.
                        For Each kvp As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringList
                            ring = kvp.Value
                            ringKey += ring.Count + 1
                        Next
                        ringKey += 1
                        writer.Write(ringKey)
                        ' A run is written as the end vertex of each of its edges, x then y;
                        ' vertex numbers are one-based, hence the - 1. The chosen run goes first
                        ' and the rest follow in dictionary order. With a single run, firstVert
                        ' stays 0 and that run is written by the next loop.
                        If ringList.Count > 1 Then
                            ring = ringList.Item(firstVert)
                            For i = 0 To ring.Count - 1
                                writer.Write(_vList.Item(ring.Item(i).v2 - 1).x)
                                writer.Write(_vList.Item(ring.Item(i).v2 - 1).y)
                            Next
                            writer.Write(_dZero)
                            writer.Write(_dZero)
                        End If
                        For Each kvp As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringList
                            If kvp.Key <> firstVert Then
                                ring = kvp.Value
                                For i = 0 To ring.Count - 1
                                    writer.Write(_vList.Item(ring.Item(i).v2 - 1).x)
                                    writer.Write(_vList.Item(ring.Item(i).v2 - 1).y)
                                Next
                                writer.Write(_dZero)
                                writer.Write(_dZero)
                            End If
                        Next
                        'need to add tuples to the end of the ring for this to work.
                        writer.Write(_dZero)
                        writer.Write(_dZero)
                        ' ringNo counts polygons written and becomes the negated return value.
                        ringNo += 1
                    End If
                End If
                gapCount = gapCount + 1
            Next

            If displayProgress Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wPolygonGaps", False)
                    ' The output file is open at this stage, so it is closed before returning.
                    writer.Close()
                    wPolygonGaps = -101 'User cancelled
                    Exit Function
                End If
                frmProg.updateProgress("Cleaning Gaps - step 5 of 5", "", 5)
            End If

            ' Final labels: the region grown from the seed gets 0 and every other triangle,
            ' slivers and gaps included, gets 1, discarding the markers used above.
            For v = 0 To _tList.Count - 1
                If _tList(v).inDA = -1 Then
                    _tList(v).inDA = 0
                Else
                    _tList(v).inDA = 1
                End If
            Next
            If displayProgress Then frmProg.Hide()

            writer.Close()
            wPolygonGaps = -ringNo
            Exit Function
        Catch excep As Exception
            ET_WriteLogEntry("!" & excep.Message & ET_GetVerString(), "wPolygonGaps", False)
            ' The file is closed if it was opened; a partly written file is left in place.
            If writer IsNot Nothing Then writer.Close()
            wPolygonGaps = -99
        End Try
    End Function

    ''' <summary>
    ''' Walks from startVertex toward endVertex. At each vertex it finds the triangle corner
    ''' containing the direction to endVertex, then either follows an existing edge lying on the
    ''' segment or inserts a vertex where the segment crosses the opposite edge, and repeats from
    ''' the vertex reached. Every half-edge laid along the segment gets edgeMarker in index and is
    ''' appended to edgeList. Returns 1 when endVertex is reached, 0 on a topology error and -99 on
    ''' an exception; anything already added stays in edgeList. startVertex is ByVal, so moving it
    ''' does not affect the caller.
    ''' </summary>
    Private Function insertSegment(ByVal startVertex As clsVertex, ByVal endVertex As clsVertex, ByVal edgeMarker As Integer, ByRef edgeList As List(Of clsHEdge)) As Integer
        Dim done As Boolean

        done = False

        Dim alreadyAdded As Boolean
        alreadyAdded = False
        Dim lastLoop As Boolean
        lastLoop = False
        Dim sLastEdge As clsHEdge
        Dim sFirstEdge As clsHEdge
        Dim eLastEdge As clsHEdge
        Dim eFirstEdge As clsHEdge
        ' A vertex's he ends at that vertex, which the he re-pointing during flips preserves. Its
        ' twin and its next half-edge therefore both leave the vertex and bound one triangle's
        ' corner there, and that corner is the first one tested.
        eFirstEdge = startVertex.he.twinHE
        sFirstEdge = startVertex.he.nextHE
        eLastEdge = eFirstEdge
        sLastEdge = sFirstEdge

        Dim aEdgeList As List(Of clsHEdge)
        aEdgeList = New List(Of clsHEdge)

        'First find direction to go from the startVertex following this procedure
        Dim rod1x As Double
        Dim rod1y As Double
        Dim rod2x As Double
        Dim rod2y As Double
        Dim rod3x As Double
        Dim rod3y As Double
        Dim rStartTOP As Double
        Dim rStartTOE As Double
        rod1x = startVertex.x
        rod1y = startVertex.y

        Dim tan2V1 As Double
        Dim v1Andv2Tan As Double
        Dim v2AndETan As Double

        Dim intersectionPoint As clsPoint
        Dim vI As clsVertex

        Dim leftFirst As Boolean
        Dim rightFirst As Boolean
        Dim pStartPoint As clsPoint

        Dim nextHE As clsHEdge
        Dim newEdge As clsHEdge

        Dim swapHE As clsHEdge
        Dim swapHE2 As clsHEdge
        Dim swapHE3 As clsHEdge
        Dim swapHE4 As clsHEdge
        Dim swapPrev As clsHEdge
        Dim twinNext As clsHEdge
        Dim twinPrev As clsHEdge
        Dim swapChord As clsHEdge

        Dim swapNeeded As Boolean
        Dim swapReturn As Integer
        Dim swapEnd As Integer
        Dim swapApex As Integer
        Dim twinApex As Integer
        Dim inCircleTest As Double
        Dim candidate1 As clsTriangle
        Dim candidate2 As clsTriangle

        Try
            ' The segment's direction is measured once from the original start vertex, and
            ' rod1x/rod1y also keep that point. The 0.04-radian tests below therefore compare
            ' directions from there, not from the current vertex.
            tan2V1 = Math.Atan2(endVertex.y - startVertex.y, endVertex.x - startVertex.x)

            Do Until done
                Do Until lastLoop
                    ' The corner contains endVertex when the RightOfDec sign against eLastEdge is
                    ' >= 0 and against sLastEdge is <= 0. Otherwise the pair rotates one triangle
                    ' around the vertex toward the indicated side. Returning to the first pair
                    ' without success is reported as topology error w=11.
                    rStartTOP = RightOfDec(eLastEdge, endVertex.x, endVertex.y)
                    rStartTOE = RightOfDec(sLastEdge, endVertex.x, endVertex.y)
                    leftFirst = (rStartTOP >= 0)
                    rightFirst = (rStartTOE <= 0)
                    If leftFirst And rightFirst Then
                        lastLoop = True
                    ElseIf leftFirst And Not rightFirst Then
                        eLastEdge = sLastEdge
                        sLastEdge = sLastEdge.twinHE.nextHE
                    ElseIf Not leftFirst Then
                        sLastEdge = eLastEdge
                        eLastEdge = eLastEdge.nextHE.nextHE.twinHE
                    End If
                    If Not lastLoop And (eLastEdge Is eFirstEdge) And (sLastEdge Is sFirstEdge) Then
                        ET_WriteLogEntry("!Topology error w=11", "insertSegment", False)
                        insertSegment = 0
                        Exit Function
                    End If
                Loop

                ' An exact zero means endVertex lies on that edge's line, so the segment runs
                ' along the edge. The edge is marked, and either the walk ends there or it
                ' continues from the edge's far vertex. An edge already taken in either direction
                ' means the walk is revisiting it, reported as w=12.
                If Math.Abs(rStartTOP) = 0 Then 'endvertex lies on Eline Eb
                    rod2x = _vList.Item(eLastEdge.v2 - 1).x
                    rod2y = _vList.Item(eLastEdge.v2 - 1).y
                    If endVertex Is _vList.Item(eLastEdge.v2 - 1) Then
                        eLastEdge.index = edgeMarker
                        edgeList.Add(eLastEdge)
                        aEdgeList.Add(eLastEdge)
                        done = True
                    Else
                        If (aEdgeList.Contains(eLastEdge) Or aEdgeList.Contains(eLastEdge.twinHE)) Then
                            ET_WriteLogEntry("!Topology error w=12", "insertSegment", False)
                            insertSegment = 0
                            Exit Function
                        Else
                            eLastEdge.index = edgeMarker
                            edgeList.Add(eLastEdge)
                            aEdgeList.Add(eLastEdge)
                            startVertex = _vList.Item(eLastEdge.v2 - 1)
                        End If
                    End If
                ElseIf Math.Abs(rStartTOE) = 0 Then 'endvertex lies on Eline Eb+1
                    rod3x = _vList.Item(sLastEdge.v2 - 1).x
                    rod3y = _vList.Item(sLastEdge.v2 - 1).y
                    If endVertex Is _vList.Item(sLastEdge.v2 - 1) Then
                        sLastEdge.index = edgeMarker
                        edgeList.Add(sLastEdge)
                        aEdgeList.Add(sLastEdge)
                        done = True
                    Else
                        If (aEdgeList.Contains(sLastEdge) Or aEdgeList.Contains(sLastEdge.twinHE)) Then
                            ET_WriteLogEntry("!Topology error w=12", "insertSegment", False)
                            insertSegment = 0
                            Exit Function
                        Else
                            sLastEdge.index = edgeMarker
                            edgeList.Add(sLastEdge)
                            aEdgeList.Add(sLastEdge)
                            startVertex = _vList.Item(sLastEdge.v2 - 1)
                        End If
                    End If
                Else    'its Between Eb and Eb+1
                    ' Otherwise the segment leaves through this triangle's interior and crosses
                    ' its opposite edge, sLastEdge.nextHE; intersect returns that crossing.
                    pStartPoint = New clsPoint(endVertex.x, endVertex.y, endVertex.z)

                    'Test here for line that goes through the start vertex
                    intersectionPoint = intersect(startVertex, pStartPoint, sLastEdge.nextHE)
                    rod2x = _vList.Item(eLastEdge.v2 - 1).x
                    rod2y = _vList.Item(eLastEdge.v2 - 1).y
                    rod3x = _vList.Item(sLastEdge.v2 - 1).x
                    rod3y = _vList.Item(sLastEdge.v2 - 1).y
                    alreadyAdded = False
                    ' A crossing within _epsilon in both x and y of an end of the opposite edge is
                    ' taken as passing through that vertex. The vertex is followed as an edge only
                    ' if it is endVertex or its direction from the original start is within 0.04
                    ' radians of the segment. Otherwise alreadyAdded stays False and a new vertex
                    ' is inserted at the crossing.
                    If (Math.Abs(intersectionPoint.x - rod2x) < _epsilon) And (Math.Abs(intersectionPoint.y - rod2y) < _epsilon) Then
                        If endVertex Is _vList.Item(eLastEdge.v2 - 1) Then
                            eLastEdge.index = edgeMarker
                            edgeList.Add(eLastEdge)
                            aEdgeList.Add(eLastEdge)
                            done = True
                            alreadyAdded = True
                        Else
                            v1Andv2Tan = Math.Atan2(rod2y - rod1y, rod2x - rod1x)
                            If Math.Abs(tan2V1 - v1Andv2Tan) < 0.04 Then
                                If (aEdgeList.Contains(eLastEdge) Or aEdgeList.Contains(eLastEdge.twinHE)) Then
                                    ET_WriteLogEntry("!Topology error w=12", "insertSegment", False)
                                    insertSegment = 0
                                    Exit Function
                                Else
                                    eLastEdge.index = edgeMarker
                                    edgeList.Add(eLastEdge)
                                    aEdgeList.Add(eLastEdge)
                                    startVertex = _vList.Item(eLastEdge.v2 - 1)
                                    alreadyAdded = True
                                End If
                            Else
                                alreadyAdded = False
                            End If
                        End If
                    ElseIf (Math.Abs(intersectionPoint.x - rod3x) < _epsilon) And (Math.Abs(intersectionPoint.y - rod3y) < _epsilon) Then
                        If endVertex Is _vList.Item(sLastEdge.v2 - 1) Then
                            sLastEdge.index = edgeMarker
                            edgeList.Add(sLastEdge)
                            aEdgeList.Add(sLastEdge)
                            done = True
                            alreadyAdded = True
                        Else
                            v2AndETan = Math.Atan2(rod3y - rod1y, rod3x - rod1x)
                            If Math.Abs(tan2V1 - v2AndETan) < 0.04 Then
                                If (aEdgeList.Contains(sLastEdge) Or aEdgeList.Contains(sLastEdge.twinHE)) Then
                                    ET_WriteLogEntry("!Topology error w=12", "insertSegment", False)
                                    insertSegment = 0
                                    Exit Function
                                Else
                                    sLastEdge.index = edgeMarker
                                    edgeList.Add(sLastEdge)
                                    aEdgeList.Add(sLastEdge)
                                    startVertex = _vList.Item(sLastEdge.v2 - 1)
                                    alreadyAdded = True
                                End If
                            Else
                                alreadyAdded = False
                            End If
                        End If
                    End If
                    ' The crossed edge is split at the crossing by addEdgeVertexPoly, which
                    ' returns the half-edge added to the segment. The new vertex is then read back
                    ' as the last entry of _vList, so that call must append it there.
                    If Not (alreadyAdded) Then
                        'Insert the intersection point into the triangulation
                        vI = New clsVertex(intersectionPoint.x, intersectionPoint.y, intersectionPoint.z)
                        nextHE = sLastEdge.nextHE
                        newEdge = addEdgeVertexPoly(nextHE, vI, edgeMarker, edgeList)
                        edgeList.Add(newEdge)
                        aEdgeList.Add(newEdge)
                        swapNeeded = False
                        swapHE = _vList(_vList.Count - 1).he.twinHE
                        swapChord = swapHE

                        ' swapHE steps through the half-edges leaving the new vertex, and swapHE2
                        ' is the edge opposite the vertex in swapHE's triangle. Hull edges and
                        ' edges with a nonzero edgeType or index on either side, including segment
                        ' edges marked above, are never flipped. swapHE advances through
                        ' swapHE2.nextHE.twinHE, and swapNeeded turns True once it is back at
                        ' swapChord.
                        Do Until swapNeeded
                            swapHE2 = swapHE.nextHE
                            If swapHE2.twinHE Is Nothing Then
                                swapHE = swapHE2.nextHE.twinHE
                                If swapHE Is swapChord Then swapNeeded = True
                            Else
                                If swapHE2.edgeType <> 0 Or swapHE2.twinHE.edgeType <> 0 Then
                                    swapHE = swapHE2.nextHE.twinHE
                                    If swapHE Is swapChord Then swapNeeded = True
                                ElseIf swapHE2.index <> 0 Or swapHE2.twinHE.index <> 0 Then
                                    swapHE = swapHE2.nextHE.twinHE
                                    If swapHE Is swapChord Then swapNeeded = True
                                Else
                                    candidate1 = swapHE.triangle
                                    swapReturn = swapHE2.nextHE.nextHE.v2
                                    swapEnd = swapHE2.v2
                                    swapApex = swapHE2.nextHE.v2
                                    swapHE4 = swapHE2.twinHE
                                    candidate2 = swapHE4.triangle
                                    twinApex = swapHE2.twinHE.nextHE.v2
                                    ' The points are the ends of swapHE2, the new vertex
                                    ' (swapApex) and the vertex across swapHE2 (twinApex); a
                                    ' negative result flips swapHE2.
                                    inCircleTest = inCircleDec(_vList(swapReturn - 1), _vList(swapEnd - 1), _vList(swapApex - 1), _vList(twinApex - 1))
                                    If inCircleTest < 0 Then
                                        ' In-place flip: triangles (A, B, new) and (B, A, T) share
                                        ' A-B. swapHE2 becomes T to new and swapHE4 becomes new to
                                        ' T, and the six half-edges are relinked into (T, new, A)
                                        ' and (new, T, B). Each triangle object is reused with its
                                        ' he re-pointed. swapHE is not advanced, so the new
                                        ' opposite edge of its triangle is tested next.
                                        swapHE3 = swapHE2.nextHE
                                        swapPrev = swapHE3.nextHE
                                        twinNext = swapHE4.nextHE
                                        twinPrev = twinNext.nextHE
                                        ' A vertex whose he is swapHE2 or swapHE4 is re-pointed
                                        ' first, because after the flip those half-edges no longer
                                        ' end at the old diagonal's ends. The replacements are
                                        ' incoming edges of the same vertices that survive the
                                        ' flip.
                                        If _vList(swapHE2.v2 - 1).he Is swapHE2 Then _
                                        _vList(swapHE2.v2 - 1).he = swapHE2.nextHE.twinHE
                                        If _vList(swapHE4.v2 - 1).he Is swapHE4 Then _
                                        _vList(swapHE4.v2 - 1).he = swapHE4.nextHE.twinHE
                                        'do the swap of v2 of swapHE2
                                        swapHE2.v2 = swapApex
                                        swapHE2.nextHE = swapPrev
                                        swapPrev.nextHE = twinNext
                                        twinNext.nextHE = swapHE2
                                        twinNext.triangle = candidate1
                                        candidate1.he = swapHE2
                                        'do the swap of v2 of swapHE4
                                        swapHE4.v2 = twinApex
                                        swapHE4.nextHE = twinPrev
                                        twinPrev.nextHE = swapHE3
                                        swapHE3.nextHE = swapHE4
                                        swapHE3.triangle = candidate2
                                        candidate2.he = swapHE3
                                    Else
                                        swapHE = swapHE2.nextHE.twinHE
                                        If swapHE Is swapChord Then swapNeeded = True
                                    End If
                                End If
                            End If
                        Loop
                        ' The walk continues from the inserted vertex, whose next corner is found
                        ' afresh by the rotation loop.
                        startVertex = _vList.Item(_vList.Count - 1)
                    End If
                End If
                ' Each pass restarts the corner search at the current vertex, and lastLoop is
                ' cleared so the rotation runs again.
                eLastEdge = startVertex.he.twinHE
                sLastEdge = startVertex.he.nextHE
                eFirstEdge = eLastEdge
                sFirstEdge = sLastEdge
                lastLoop = False
            Loop
            insertSegment = 1
            Exit Function
        Catch excep As Exception
            ' Edits already made to the triangulation and to edgeList are kept when an exception
            ' is logged.
            ET_WriteLogEntry("!" & excep.Message & ET_GetVerString(), "insertSegment", False)
            insertSegment = -99
            Exit Function
        End Try
    End Function

End Class
