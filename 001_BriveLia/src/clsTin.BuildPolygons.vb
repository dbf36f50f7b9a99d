Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class clsTin

#Region " Relink "


    '-------------------------------------------------------------------- 
    Public Function wBuildPolygons(ByVal outFileName As String, ByRef frmProg As frmRun) As Integer
        'groups the triangles into areas using the flat edges and builds a polygon for each area
        'connects internal rings and external rings into a single polygon
        'writes the polygons to a binary file
        '--------------------------------------------------------------------
        'returns: - error codes (1000001 = cancelled, 1000099 = error)
        '         - negative number of polygons written to polygon file if successful
        '--------------------------------------------------------------------

        Dim showProgress As Boolean = False
        Dim writer As BinaryWriter = Nothing
        Dim startHE As clsHEdge
        Dim tempHE As clsHEdge
        Dim currentTriangle As clsTriangle
        Dim found As Boolean
        Dim heIn As clsHEdge
        Dim polyCount As Integer
        Dim bID As Integer
        Dim ringList As List(Of clsHEdge)
        Dim ringHT As Dictionary(Of Integer, List(Of clsHEdge))
        Dim tempRing As List(Of clsHEdge)
        Dim startringHE As clsHEdge
        Dim tempVertex As clsVertex
        Dim triangleList As List(Of clsTriangle)
        Dim i As Integer
        Dim j As Integer
        Dim count As Integer
        Dim edgeCount As Integer
        Dim ringCount As Integer
        Dim foundRing As Boolean
        Dim key As Integer
        Dim switch As Boolean
        Dim tempRingVertex As clsVertex

        Try

            'open file for polygons
            writer = New BinaryWriter(File.Open(outFileName, FileMode.Create))

            If Not (frmProg Is Nothing) Then
                showProgress = True
            End If

            If showProgress = True Then
                frmProg.initStep("Building Polygons - step 1 of 4", "Processing", 1, 4, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            'reset
            For i = 0 To _tList.Count - 1
                ' inDA states: 0 means not yet reached, -1 reached from the start fill, 3 and up
                ' is an area id from step 2, and -2 means already taken into a traced ring.
                _tList.Item(i).inDA = 0
            Next

            triangleList = New List(Of clsTriangle)
            ' Item(1) is the second entry of _vList. The fill starts from the triangle of that
            ' vertex's half-edge. Fewer than two vertices throws, and the call returns 1000099.
            tempVertex = _vList.Item(1)  'get first triangle on list next to vertex 1
            currentTriangle = tempVertex.he.triangle
            triangleList.Add(currentTriangle)
            currentTriangle.inDA = -1
            ' The fill is breadth-first, with triangleList as a queue. It crosses only flat edges
            ' (edgeType = 0) and marks each triangle -1 when it is queued, so no triangle is
            ' queued twice.
            Do 'get the rest of the triangles (connected) recursively

                ' Edges without a twin border no triangle and are skipped.
                If Not currentTriangle.he.twinHE Is Nothing Then
                    If currentTriangle.he.edgeType = 0 And currentTriangle.he.twinHE.triangle.inDA = 0 Then
                        currentTriangle.he.twinHE.triangle.inDA = -1
                        triangleList.Add(currentTriangle.he.twinHE.triangle)
                    End If
                End If
                If Not currentTriangle.he.nextHE.twinHE Is Nothing Then
                    If currentTriangle.he.nextHE.edgeType = 0 And currentTriangle.he.nextHE.twinHE.triangle.inDA = 0 Then
                        currentTriangle.he.nextHE.twinHE.triangle.inDA = -1
                        triangleList.Add(currentTriangle.he.nextHE.twinHE.triangle)
                    End If
                End If
                If Not currentTriangle.he.nextHE.nextHE.twinHE Is Nothing Then
                    If currentTriangle.he.nextHE.nextHE.edgeType = 0 And currentTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                        currentTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = -1
                        triangleList.Add(currentTriangle.he.nextHE.nextHE.twinHE.triangle)
                    End If
                End If

                triangleList.RemoveAt(0)
                If triangleList.Count > 0 Then
                    currentTriangle = triangleList.Item(0)
                End If

            Loop While triangleList.Count > 0

            If showProgress = True Then
                frmProg.Hide()
                ' Cancelling is only checked between steps, so a step already running always
                ' finishes first.
                If frmProg.cancelPressed = True Then
                    ET_WriteLogEntry("User interrupt", "wBuildPolygons", False)
                    writer.Close()
                    wBuildPolygons = 1000001
                    Exit Function
                End If

                frmProg.updateProgress("Building Polygons - step 2 of 4", "", 2)

            End If

            bID = 3
            count = 0

            'loop through all of the triangles (buildings)
            For i = 0 To _tList.Count - 1
                If _tList.Item(i).inDA = 0 Then
                    ' Only triangles with at least one non-flat edge seed an area. All-flat
                    ' triangles join an area only by being reached through the fill.
                    If _tList.Item(i).he.edgeType > 0 Or _tList.Item(i).he.nextHE.edgeType > 0 Or _tList.Item(i).he.nextHE.nextHE.edgeType > 0 Then
                        currentTriangle = _tList.Item(i)
                        triangleList.Clear()
                        triangleList.Add(currentTriangle)
                        currentTriangle.inDA = bID
                        Do 'get the rest of the triangles (connected) recursively

                            ' Here twins are not tested for Nothing. A flat edge without a twin
                            ' throws, and the call returns 1000099.
                            If currentTriangle.he.edgeType = 0 And currentTriangle.he.twinHE.triangle.inDA = 0 Then
                                currentTriangle.he.twinHE.triangle.inDA = bID
                                triangleList.Add(currentTriangle.he.twinHE.triangle)
                            End If
                            If currentTriangle.he.nextHE.edgeType = 0 And currentTriangle.he.nextHE.twinHE.triangle.inDA = 0 Then
                                currentTriangle.he.nextHE.twinHE.triangle.inDA = bID
                                triangleList.Add(currentTriangle.he.nextHE.twinHE.triangle)
                            End If
                            If currentTriangle.he.nextHE.nextHE.edgeType = 0 And currentTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                                currentTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = bID
                                triangleList.Add(currentTriangle.he.nextHE.nextHE.twinHE.triangle)
                            End If

                            triangleList.RemoveAt(0)
                            If triangleList.Count > 0 Then
                                currentTriangle = triangleList.Item(0)
                            End If

                        Loop While triangleList.Count > 0

                        ' Each connected group gets its own id, counting up from 3.
                        bID = bID + 1

                    End If
                End If
                count = count + 1
            Next

            If showProgress = True Then
                frmProg.Hide()
                If frmProg.cancelPressed = True Then
                    ET_WriteLogEntry("User interrupt", "wBuildPolygons", False)
                    writer.Close()
                    wBuildPolygons = 1000001
                    Exit Function
                End If

                frmProg.updateProgress("Building Polygons - step 3 of 4", "", 3)

            End If

            'now triangles have been grouped into building areas. (inDA = building ID)
            'a polygon may have an internal ring(s) (lake or other feature)
            'now go thru the triangles in a building and for each triangle edge on the ring, add line segments to a list
            'when the list is back where it started, put the ring in the polygon object.

            ringList = New List(Of clsHEdge)

            startHE = Nothing
            startringHE = Nothing
            tempHE = Nothing
            heIn = Nothing
            found = False
            polyCount = 0
            count = 0

            For i = 0 To _tList.Count - 1

                'only triangles that are not connected to the first 4 vertices
                If _tList.Item(i).he.v2 > 4 And _tList.Item(i).he.nextHE.v2 > 4 And _tList.Item(i).he.nextHE.nextHE.v2 > 4 Then

                    ' Positive inDA means an area triangle that no traced ring has taken yet. Area
                    ' ids start at 3, so they always pass this test.
                    If _tList.Item(i).inDA > 0 Then

                        'get an edge on the polygon ring
                        currentTriangle = _tList.Item(i)
                        bID = currentTriangle.inDA
                        ringList = New List(Of clsHEdge)
                        ringList.Add(currentTriangle.he)
                        ringList.Add(currentTriangle.he.nextHE)
                        ringList.Add(currentTriangle.he.nextHE.nextHE)
                        j = 2 'set the pointer to the last edge in the list

                        'now check around the rest of the triangles connected to this one (O(n) problem)
                        'don't check the twins of other edges in this list as they get included if
                        'they are not flat.

                        currentTriangle.inDA = -2
                        found = True
                    End If

                    If found = True Then
                        edgeCount = 0
                        ' The walk keeps j on one edge of ringList. If the twin's triangle is in
                        ' the same area, that triangle is absorbed and its edges replace the twin
                        ' in the list. Otherwise j steps on, wrapping to 0.
                        Do
                            startHE = ringList.Item(j)
                            If startHE.twinHE.triangle.inDA = bID Then
                                'this is a polygon ring edge

                                heIn = ringList.Item(j).twinHE
                                currentTriangle = heIn.triangle
                                If currentTriangle.inDA = bID Then
                                    'only look at triangles with the same building ID

                                    If j > 0 Then 'there are edges before this one in the ring

                                        'look at the next edge just before this in the edgelist
                                        If ringList.Item(j - 1).twinHE Is heIn.nextHE Then 'it is the same (common) edge between two triangles
                                            ' The twin triangle shares two edges with the ring
                                            ' here: this one and the one before it. Both are
                                            ' replaced by its single remaining edge, and j moves
                                            ' back to that edge.
                                            ringList.Item(j) = heIn.nextHE.nextHE 'replace the twin of current edge with the next edge oriented CCW to it in the current triangle
                                            ringList.RemoveAt(j - 1) 'and remove the common edge since we don't need it any more
                                            j = j - 1
                                        Else
                                            'just replace the twin of the current edge with the next edge oriented CW to it
                                            ringList.Item(j) = heIn.nextHE

                                            'check the next edge in the ring to get the starting edge (to stop the do loop)
                                            If j = ringList.Count - 1 Then 'if the start vertex is the first vertex
                                                startringHE = ringList.Item(0)
                                                ' The triangle's other free edge is the twin of the
                                                ' next ring edge, so both cancel. Only heIn.nextHE
                                                ' stays in place of the current edge.
                                                If heIn.nextHE.nextHE.twinHE Is startringHE Then  'the next edge in the ring is the start edge
                                                    'remove the starting edge so that the edge list is correctly oriented for this edge
                                                    ringList.Remove(startringHE)
                                                    j = j - 1 'shorten the edge list by 1
                                                Else
                                                    j = j + 1
                                                    ' Otherwise both free edges of the absorbed triangle
                                                    ' go in, in ring order, with j on the second.
                                                    ringList.Insert(j, heIn.nextHE.nextHE)

                                                End If

                                            Else 'the start vertex is not the first vertex
                                                startringHE = ringList.Item(j + 1)
                                                If heIn.nextHE.nextHE.twinHE Is startringHE Then  'then next edge is the start edge
                                                    'remove the starting edge so that the edge list is correctly oriented for this edge
                                                    ringList.Remove(startringHE)
                                                Else
                                                    j = j + 1
                                                    ringList.Insert(j, heIn.nextHE.nextHE)
                                                End If

                                            End If

                                        End If

                                    Else 'working on the first edge in the list

                                        If ringList.Item(ringList.Count - 1).twinHE Is heIn.nextHE Then 'it is the same (common) edge between two triangles
                                            ringList.Item(j) = heIn.nextHE.nextHE 'replace the twin of the current edge with the next edge oriented CCW to it in the current triangle
                                            ringList.RemoveAt(ringList.Count - 1) 'and remove the common edge since we don't need it any more
                                        Else
                                            'just replace the current edge with the next edge oriented CW to it
                                            ringList.Item(j) = heIn.nextHE

                                            'check the next edge in the ring to get the starting edge (to stop the do loop)
                                            If j = ringList.Count - 1 Then 'if the start vertex is the first vertex
                                                startringHE = ringList.Item(0)
                                                If heIn.nextHE.nextHE.twinHE Is startringHE Then  'the next edge in the ring is the begin edge (stop)
                                                    'remove the starting edge so that the edge list is correctly oriented for this edge
                                                    ringList.Remove(startringHE)
                                                    j = j - 1 'shorten the edge list by 1
                                                Else
                                                    j = j + 1
                                                    ringList.Insert(j, heIn.nextHE.nextHE)
                                                End If

                                            Else 'the start vertex is not the first vertex
                                                startringHE = ringList.Item(j + 1)
                                                If heIn.nextHE.nextHE.twinHE Is startringHE Then  'then next edge is the start edge
                                                    'remove the starting edge so that the edge list is correctly oriented for this edge
                                                    ringList.Remove(startringHE)
                                                Else
                                                    j = j + 1
                                                    ringList.Insert(j, heIn.nextHE.nextHE)
                                                End If
                                            End If
                                        End If

                                    End If

                                    ' edgeCount counts consecutive edges skipped without absorbing
                                    ' anything.
                                    edgeCount = 0 'reset counter since we added an edge

                                    currentTriangle.inDA = -2 'flag current triangle as in the area

                                Else 'skip the current edge if it is not in the same building ID
                                    If j = ringList.Count - 1 Then
                                        j = 0
                                    Else
                                        j = j + 1
                                    End If
                                End If

                            Else 'skip the current edge if it is not in the same building ID
                                If j = ringList.Count - 1 Then
                                    j = 0
                                Else
                                    j = j + 1
                                End If
                                edgeCount = edgeCount + 1
                            End If

                            'check to see if the ring has been closed
                            If edgeCount > ringList.Count Then
                                found = False
                            End If

                        Loop While found = True

                        'flag the ring edges with the building ID
                        For j = 0 To ringList.Count - 1
                            startHE = ringList.Item(j)
                            startHE.edgeType = bID
                        Next

                        'put the rings in a dictionary with the end vertex of each ring as the key
                        tempRing = New List(Of clsHEdge)
                        ringHT = New Dictionary(Of Integer, List(Of clsHEdge))
                        foundRing = False
                        ' The traced list is consumed from the front until it is empty.
                        If ringList.Count > 0 Then
                            Do
                                startHE = ringList.Item(0)
                                ' An edge whose twin also carries this bID was traced in both
                                ' directions. This is the seam that joins an inner ring to the
                                ' outer boundary in the single traced list, so it is dropped and
                                ' ends the current run.
                                If Not startHE.twinHE.edgeType = bID Then
                                    'only add edges that are not in internal rings
                                    If foundRing = True Then
                                        tempRing.Add(startHE)
                                    Else

                                        ' twinHE.v2 is the start vertex of startHE. If some stored
                                        ' run ends there, this run continues it, so the pieces of
                                        ' one ring split by seams are joined back together.
                                        If ringHT.ContainsKey(startHE.twinHE.v2) Then 'search the existing rings for the start region
                                            tempRing = ringHT.Item(startHE.twinHE.v2)
                                            ringHT.Remove(startHE.twinHE.v2) 'remove it from the HT temporarily
                                            tempRing.Add(startHE) 'add the current edge
                                            foundRing = True
                                        Else
                                            tempRing = New List(Of clsHEdge)
                                            tempRing.Add(startHE)
                                            foundRing = True
                                        End If

                                    End If
                                    ringList.RemoveAt(0)
                                Else
                                    If foundRing = True Then 'put ring in the appropriate dictionary
                                        ' Runs are keyed by the end vertex of their last edge.
                                        ' Dictionary.Add throws on a duplicate key, and that ends
                                        ' the whole call with 1000099.
                                        ringHT.Add(tempRing.Item(tempRing.Count - 1).v2, tempRing)

                                        tempRing = New List(Of clsHEdge)
                                        foundRing = False

                                    End If
                                    ringList.RemoveAt(0)
                                End If

                            Loop While ringList.Count > 0
                            If tempRing.Count > 0 Then
                                If ringHT.ContainsKey(tempRing.Item(tempRing.Count - 1).v2) Then 'search the existing rings for the start region
                                    Debug.Print("Error adding ring - key=" & tempRing.Item(tempRing.Count - 1).v2)
                                    Debug.Print("Coords=" & _vList.Item(tempRing.Item(tempRing.Count - 1).v2 - 1).x & "," & _vList.Item(tempRing.Item(tempRing.Count - 1).v2 - 1).y)
                                Else
                                    ringHT.Add(tempRing.Item(tempRing.Count - 1).v2, tempRing)
                                End If

                            End If

                        End If

                        key = 0
                        tempRingVertex = Nothing
                        switch = False
                        ringCount = 0


                        'find the external ring of the polygon
                        If ringHT.Count > 1 Then
                            For Each pair As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringHT 'start with the first key
                                key = pair.Key

                                ' Starting from the first ring, its end vertex is tested with
                                ' vertexInRing against every other ring. If it lies inside one,
                                ' that ring is tried next. The first ring whose vertex lies in no
                                ' other ring is written first as the external ring.
                                Do While switch = False 'search for an external ring to start the polygon
                                    tempRingVertex = _vList.Item(key - 1)
                                    switch = True
                                    For Each otherPair As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringHT 'search within another ring in the polygon to make sure the vertex is external
                                        If Not otherPair.Key = key Then
                                            tempRing = otherPair.Value
                                            If vertexInRing(tempRingVertex, tempRing) Then 'this is not an external vertex
                                                key = otherPair.Key
                                                switch = False 'try again with another vertex
                                                Exit For
                                            End If
                                        End If
                                    Next
                                Loop

                                If switch = True Then
                                    Exit For
                                End If
                            Next
                        End If

                        'count the points of the polygon, one extra per ring for its end mark
                        For Each pair As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringHT

                            tempRing = pair.Value
                            ' Each ring adds one point per edge, plus one end mark. For example,
                            ' an outer ring of 5 edges and one hole of 3 gives 6 + 4 + 1 = 11
                            ' coordinate pairs after this Int32.
                            ringCount = ringCount + tempRing.Count + 1
                        Next
                        ringCount = ringCount + 1 'add one for the end mark of the polygon
                        ' Record layout: an Int32 point count, then Double x,y pairs for each
                        ' ring, each ring closed by a (_dZero,_dZero) pair, then one more pair
                        ' ending the polygon.
                        writer.Write(ringCount)

                        'write polygon to file
                        If ringHT.Count > 1 Then
                            tempRing = ringHT.Item(key)
                            For j = 0 To tempRing.Count - 1 'write the external ring
                                ' Each edge contributes only its end vertex v2, so the first point
                                ' of a ring is not repeated at its end. v2 is 1-based, hence the -
                                ' 1.
                                writer.Write(_vList.Item(tempRing.Item(j).v2 - 1).x)
                                writer.Write(_vList.Item(tempRing.Item(j).v2 - 1).y)
                            Next
                            writer.Write(_dZero)  'and mark the end of the ring
                            writer.Write(_dZero)
                        End If

                        For Each pair As KeyValuePair(Of Integer, List(Of clsHEdge)) In ringHT
                            If Not pair.Key = key Then
                                tempRing = pair.Value
                                For j = 0 To tempRing.Count - 1 'write the internal rings
                                    writer.Write(_vList.Item(tempRing.Item(j).v2 - 1).x)
                                    writer.Write(_vList.Item(tempRing.Item(j).v2 - 1).y)
                                Next
                                writer.Write(_dZero)  'and mark the end of the ring
                                writer.Write(_dZero)
                            End If
                        Next
                        writer.Write(_dZero)  'and mark the end of the polygon
                        writer.Write(_dZero)
                        polyCount = polyCount + 1
                    End If
                End If
                count = count + 1
            Next

            If showProgress = True Then
                If frmProg.cancelPressed = True Then
                    ET_WriteLogEntry("User interrupt", "wBuildPolygons", False)
                    writer.Close()
                    wBuildPolygons = 1000001
                    Exit Function
                End If

                frmProg.updateProgress("Building Polygons - step 4 of 4", "", 4)

            End If

            'reset: outside triangles to 0, area triangles to 1
            For i = 0 To _tList.Count - 1

                ' This overwrites the area ids. Afterwards, inDA is 0 only for triangles reached
                ' by the start fill and 1 for all others, including unreached ones left at 0.
                If _tList.Item(i).inDA = -1 Then
                    _tList.Item(i).inDA = 0
                Else
                    _tList.Item(i).inDA = 1
                End If
            Next

            If showProgress = True Then
                frmProg.Hide()
            End If

            writer.Close()

            ' Success is always zero or negative, so it cannot be mistaken for the positive error
            ' codes. No polygons returns 0.
            wBuildPolygons = 0 - polyCount 'number returned is the negative number of polygons

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString, "wBuildPolygons", False)
            If writer IsNot Nothing Then writer.Close()
            wBuildPolygons = 1000099
        End Try

    End Function

#End Region

End Class
