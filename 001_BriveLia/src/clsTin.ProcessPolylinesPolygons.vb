Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Math
Imports System.Collections.Generic
Partial Public Class clsTin

#Region "Methods - process polylines"

    '*************************************************************************
    'procedure: processPolylines
    'purpose: This procedure reads ET binary data file and builds topology
    'method: It reads binary file point by point and forms contour polylines
    'from points. Each polyline is converted to a set of TIN edges. 

    'input: binReader = reader of the binary file
    '       fSize -  size of the input file
    '       dTol  -  coordinate tolerance for vertex selection
    '       edgeSide - side of the mesh breakline
    '       breakType - type of the breakline
    'output: negative value of the number of vertices in the TIN if operation
    '       is successful. Error number otherwise.
    '*************************************************************************

    Private Function processPolylines(ByRef binReader As System.IO.BinaryReader, _
                                      ByVal fSize As Long, ByVal dTol As Double, _
                                      ByVal edgeSide As String, ByVal breakType As String, _
                                      ByRef frmProg As BriveLia.frmRun) As Integer

        'local variables
        Dim currVertex, startVertex, prevVertex As clsVertex
        Dim currPt, prevPt As clsPoint
        Dim crd As clsPoint
        Dim nCount As Long
        Dim retCode, j, k, m As Integer
        Dim i, l, n, o, lastVertexIndex, edgeType As Integer
        Dim vList As List(Of clsVertex)
        Dim pointList As List(Of clsPoint)
        Dim edgeList As List(Of clsHEdge)
        Dim stepPosition, stepSize, fileStep As Integer
        Dim ptCount As Integer
        Dim progress As Boolean
        Dim cancel As Boolean

        startVertex = Nothing
        prevVertex = Nothing

        ' 1000000 stays the result only if nothing else assigns it. Other codes are 1000001 for
        ' cancel, 1000098 when insertPoint returns Nothing, 1000099 for an exception, and negative
        ' codes passed on from insertSegment. Success returns minus the vertex count.
        processPolylines = 1000000
        retCode = 0
        ' The byte count treats the first 40 bytes as already read. It has to match the reader's
        ' position, because the loop ends on this count and not on the stream.
        nCount = 40
        progress = False
        cancel = False

        Try

            'Initialize the tolerance value
            _epsilon = dTol

            'processing breakline
            'by default my TIN edges have soft breakline
            If breakType = "soft" Then
                ' Any breakType other than "soft" or "hard" leaves edgeType at 0.
                edgeType = 1
            ElseIf breakType = "hard" Then
                edgeType = 2
            End If

            If Not frmProg Is Nothing Then
                progress = True
            End If

            If progress Then

                'report progress
                tCommon.getProgressParam(100, stepSize, fileStep)
                frmProg.initStep("Building Topology", "0% processed", 0, stepSize, fileStep)
                frmProg.Show()
                ' Pumps pending window messages so the form is drawn before the read loop starts.
                Application.DoEvents()

            End If

            'insert points to TIN - read binary file point by point, create polyline (set of points).
            'with longest northing. Determine northing and easting for the
            'vertex with longest northing. Insert vertex and get pointer to this vertex.
            'advance to the next point in the polyline. Get vertex and pointer to vertex.
            'insert HE between two vertices in the polyline.
            While nCount < fSize

                If progress Then

                    'Report progress to the progress bar.
                    stepPosition = (nCount * 100) \ fSize
                    ' stepPosition is a whole percentage. nCount is Long, so nCount * 100 does not
                    ' overflow for large files. Example: nCount = 500000 and fSize = 2000000 give
                    ' 25.
                    If stepPosition - ptCount >= fileStep Then

                        ' The cancel flag is polled only when progress reaches a new step, not on
                        ' every feature.
                        cancel = frmProg.cancelPressed
                        If cancel Then
                            tCommon.ET_WriteLogEntry("User interrupt", "processPolylines", False)
                            processPolylines = 1000001
                            Exit Function
                        End If

                        ' Rounds down to a multiple of fileStep. Example: with fileStep 5, a
                        ' position of 27 reports 25.
                        ptCount = (stepPosition \ fileStep) * fileStep
                        frmProg.progressMessage = ptCount.ToString & "% processed"
                        frmProg.updateProgress("", "", ptCount)

                    End If

                End If

                'Read point number
                j = binReader.ReadInt32
                'Read number of points in the feature
                k = binReader.ReadInt32

                'count bytes in the stream (bytes for point count and feature count)
                nCount = nCount + 8

                'feature index
                lastVertexIndex = j + 3

                'create new list of points which make polyline (polylines consist of points)
                pointList = New List(Of clsPoint)

                'Read all points in the polyline, do minimax.
                For i = 1 To k

                    'read ordinates - each point consists of 3 ordinates. Easting (x) and northing (y)
                    'are double values and elevation (z)is float value
                    Dim dX As Double = binReader.ReadDouble
                    Dim dY As Double = binReader.ReadDouble
                    ' Each point takes 8 + 8 + 4 = 20 bytes, so a feature of k points takes 8 +
                    ' 20k bytes. Example: 3 points take 8 + 60 = 68 bytes.
                    Dim fZ As Single = binReader.ReadSingle

                    'count bytes in the stream 
                    'each point consist of 8+8+4 bytes
                    'de facto bytes count for point is 20
                    nCount = nCount + 20

                    'find min and max of z elevation for the data file
                    'if easting and northing are not equal to zero
                    'and the value of elevation is not absolute zero
                    If Not dX = 0 And Not dY = 0 And Not fZ = 2.1474836E+09F Then

                        'don't use control vertices for min max calculation
                        If i = 1 Then

                            'control vertices are first 4 vertices from data file
                            'use first vertex elevation for min max
                            If _vList.Count = 4 Then
                                ' _vList.Count is read before this feature's points are inserted,
                                ' because insertion follows the read loop. If the first point of a
                                ' feature is invalid, no seeding happens and its values fold into
                                ' whatever _zmin and _zmax already hold.
                                _zmin = fZ
                                _zmax = fZ
                            Else
                                _zmin = Min(_zmin, fZ)
                                _zmax = Max(_zmax, fZ)
                            End If

                        Else
                            _zmin = Min(_zmin, fZ)
                            _zmax = Max(_zmax, fZ)
                        End If

                    End If

                    'add new point to the list of points
                    pointList.Add(New clsPoint(dX, dY, fZ))

                Next i

                'Insert vertices and build upstream edges.
                o = 0
                vList = New List(Of clsVertex)
                Dim bEnd As Boolean = False
                Dim verts As New List(Of clsPoint)

                'insert points in the TIN as vertices in the mesh
                While bEnd = False

                    ' A feature with a point count of zero or less leaves pointList empty. This
                    ' indexing then throws, and the call returns 1000099.
                    currPt = pointList(o)

                    ' Same validity test as in the min/max step, so the z range only covers points
                    ' that are inserted. An invalid point stays in vList as Nothing so it splits
                    ' the polyline into separate runs.
                    If Not currPt.x = 0 And Not currPt.y = 0 And Not currPt.z = 2.1474836E+09F Then

                        'polyline is composed of valid points. Insert each point to TIN
                        'as a vertex
                        currVertex = insertPoint(currPt.x, currPt.y, currPt.z)
                        If currVertex Is Nothing Then

                            processPolylines = 1000098

                            ' Jumps to the label at the end, so the return code set above stands.
                            GoTo exit_function

                        Else

                            'add point to the point list
                            verts.Add(currPt)

                            'add vertex to the vertex list
                            vList.Add(currVertex)

                        End If

                    Else

                        'point is invalid, add nothing to the vertex list
                        vList.Add(Nothing)

                    End If

                    o = o + 1
                    If o = pointList.Count Then bEnd = True

                End While

                'if list os vertices for the polyline contain more that one vertex
                'create upstream edges between vertices in the list.
                If vList.Count > 1 Then

                    'loop for all vertices in the list
                    Dim vPrev As clsVertex = Nothing
                    Dim bEnd2 As Boolean = False
                    Dim vAll As New List(Of clsVertex)

                    For Each vCurrent As clsVertex In vList

                        ' Is compares references, and Nothing Is Nothing is True, so repeats of
                        ' one vertex and runs of invalid points collapse to one entry. Example: A,
                        ' A, Nothing, Nothing, B becomes A, Nothing, B.
                        If Not vCurrent Is vPrev Then
                            vAll.Add(vCurrent)
                            vPrev = vCurrent
                        End If

                    Next

                    Dim edges As New List(Of clsHEdge)
                    Dim edgeAll As New Collection

                    ' A segment needs at least two entries; with exactly one, nothing is inserted.
                    If vAll.Count > 1 Then

                        'use first vertex as a reference point
                        startVertex = vAll.Item(0)
                        For l = 1 To vAll.Count - 1

                            'start new edge
                            currVertex = vAll.Item(l)

                            If Not currVertex Is Nothing Then

                                'if start vertex is valid and current vertex is not the same as
                                'start vertex, insert vertex (currVertex) to TIN
                                If Not startVertex Is Nothing Then

                                    If Not startVertex Is currVertex Then

                                        ' A negative result is an error code and is returned to
                                        ' the caller unchanged.
                                        retCode = insertSegment(startVertex, currVertex, lastVertexIndex, edges)
                                        If retCode < 0 Then

                                            processPolylines = retCode
                                            GoTo exit_function

                                        End If

                                    End If

                                End If

                                'advance to the next point in the polyline
                                startVertex = currVertex

                            Else

                                ' A gap ends the current run. Its edges are stored as one list,
                                ' and the next valid vertex starts a new run with no segment
                                ' across the gap.
                                startVertex = Nothing

                                If edges.Count > 0 Then
                                    edgeAll.Add(edges)
                                End If

                                edges = New List(Of clsHEdge)

                            End If

                        Next l

                    End If

                    For Each edgeList In edgeAll

                        'for each list of TIN edges which represent polyline set appropriate edge type
                        For k = 0 To edgeList.Count - 1

                            ' Only edges that still carry this feature's index are typed. Edges in
                            ' the list with any other index keep their type.
                            If edgeList(k).index = lastVertexIndex Then
                                'set edge index to 0 this edge was already processed and it should not be treated
                                'as original breakline segment
                                edgeList(k).index = 0
                                ' Both halves of the edge get the same type.
                                edgeList(k).edgeType = edgeType
                                edgeList(k).twinHE.edgeType = edgeType
                            End If

                        Next k

                    Next edgeList

                End If

            End While

            If progress Then
                frmProg.Hide()
                Application.DoEvents()
            End If

            'assign function return
            processPolylines = -_vList.Count

        Catch ex As Exception
            ' A file that ends inside a record makes the reader throw EndOfStreamException, which
            ' lands here along with any other exception raised in the loop.
            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "processPolylines", False)
            processPolylines = 1000099
        End Try

        'Each function should have only one exit point. This return can be
        'triggered for the error codes
exit_function:

    End Function

    '*************************************************************************
    'procedure: processPolygons
    'purpose: This procedure reads ET binary data file and builds topology
    'method: It reads binary file point by point and forms polygons from points.
    'Each polygon is converted to a set of TIN edges. 
    'method: It reads binary file point by point and forms contour polylines
    'from points. Each polyline is converted to a set of TIN edges. 

    'input: binReader = reader of the binary file
    '       fSize -  size of the input file
    '       dTol  -  coordinate tolerance for vertex selection
    '       edgeSide - side of the mesh breakline
    '       breakType - type of the breakline
    'output: negative value of the number of vertices in the TIN if operation
    '       is successful. Error number otherwise.
    '*************************************************************************

    Private Function processPolygons(ByRef binReader As System.IO.BinaryReader, _
                                     ByVal fSize As Long, ByVal dTol As Double, _
                                     ByVal edgeSide As String, ByVal breakType As String, _
                                     ByRef frmProg As BriveLia.frmRun) As Integer

        'local variables
        Dim currVertex, startVertex, firstVertex, prevVertex As clsVertex
        Dim currPt, prevPt As clsPoint
        Dim rightTriangles, leftTriangles As tListOfTriangles
        Dim crd As clsPoint
        Dim nCount As Long
        Dim retCode, j, k, m As Integer
        Dim i, l, n, o, lastVertexIndex, edgeType As Integer
        Dim vList As List(Of clsVertex)
        Dim pointList As List(Of clsPoint)
        Dim edgeList As List(Of clsHEdge)
        Dim stepPosition, stepSize, fileStep As Integer
        Dim ptCount As Integer
        Dim progress As Boolean
        Dim cancel As Boolean

        startVertex = Nothing
        firstVertex = Nothing
        prevVertex = Nothing

        processPolygons = 1000000
        retCode = 0
        ' Same 40-byte starting count as in processPolylines.
        nCount = 40
        progress = False
        cancel = False

        Try

            'Initialize the tolerance value
            _epsilon = dTol

            'processing breakline
            'by default my TIN edges have soft breakline
            If breakType = "soft" Then
                edgeType = 1
            ElseIf breakType = "hard" Then
                edgeType = 2
            End If

            If Not frmProg Is Nothing Then
                progress = True
            End If

            If progress Then

                'progress parameters
                'file step = 100 / stepSize
                'if file in processed in 20 steps, then stepSize - 100 / 20 = 5 %
                'if file is processed in 22 steps, then file step = 5 %
                tCommon.getProgressParam(100, stepSize, fileStep)
                frmProg.initStep("Building Topology", "0% processed", 0, stepSize, fileStep)
                frmProg.Show()
                Application.DoEvents()

            End If

            'insert points to TIN - read binary file point by point, create polygon (set of points).
            'with longest northing. Determine northing and easting for the
            'vertex with longest northing. Insert vertex and get pointer to this vertex.
            'advance to the next point in the polygon. Get vertex and pointer to vertex.
            'insert HE between two vertices in the polygon.
            While nCount < fSize

                If progress Then

                    'Report progress to the progress bar.
                    stepPosition = (nCount * 100) \ fSize
                    If stepPosition - ptCount >= fileStep Then

                        cancel = frmProg.cancelPressed
                        If cancel Then
                            tCommon.ET_WriteLogEntry("User interrupt", "processPolygons", False)
                            processPolygons = 1000001
                            Exit Function
                        End If

                        ptCount = (stepPosition \ fileStep) * fileStep
                        frmProg.progressMessage = ptCount.ToString & "% processed"
                        frmProg.updateProgress("", "", ptCount)

                    End If

                End If

                'Read point number
                j = binReader.ReadInt32
                'Read number of points in the feature
                k = binReader.ReadInt32

                'count bytes in the stream (bytes for point count and feature count)
                nCount = nCount + 8

                'feature index
                lastVertexIndex = j + 3

                'create new list of points which make polygon (polygons consist of points)
                pointList = New List(Of clsPoint)

                'Read all points in the polygon, do minimax.
                For i = 1 To k

                    'read ordinates - each point consists of 3 ordinates. Easting (x) and northing (y)
                    'are double values and elevation (z)is float value
                    Dim dX As Double = binReader.ReadDouble
                    Dim dY As Double = binReader.ReadDouble
                    Dim fZ As Single = binReader.ReadSingle

                    'count bytes in the stream 
                    'each point consist of 8+8+4 bytes
                    'de facto bytes count for point is 20
                    nCount = nCount + 20

                    'find min and max of z elevation for the data file
                    'if easting and northing are not equal to zero
                    'and the value of elevation is not absolute zero
                    If Not dX = 0 And Not dY = 0 And Not fZ = 2.1474836E+09F Then

                        'don't use control vertices for min max calculation
                        If i = 1 Then

                            'control vertices are first 4 vertices from data file
                            'use first vertex elevation for min max
                            If _vList.Count = 4 Then
                                _zmin = fZ
                                _zmax = fZ
                            Else
                                _zmin = Min(_zmin, fZ)
                                _zmax = Max(_zmax, fZ)
                            End If

                        Else
                            _zmin = Min(_zmin, fZ)
                            _zmax = Max(_zmax, fZ)
                        End If

                    End If

                    'add new point to the list of points
                    pointList.Add(New clsPoint(dX, dY, fZ))

                Next i

                'Insert vertices and build upstream edges.
                o = 0
                vList = New List(Of clsVertex)
                Dim bEnd As Boolean = False
                Dim verts As New List(Of clsPoint)

                'insert points in the TIN as vertices in the mesh
                While bEnd = False

                    currPt = pointList(o)

                    If Not currPt.x = 0 And Not currPt.y = 0 And Not currPt.z = 2.1474836E+09F Then

                        'polyline is composed of valid points. Insert each point to TIN
                        'as a vertex
                        currVertex = insertPoint(currPt.x, currPt.y, currPt.z)
                        If currVertex Is Nothing Then

                            processPolygons = 1000098

                            GoTo exit_function

                        Else

                            'add point to the point list
                            verts.Add(currPt)

                            'add vertex to the vertex list
                            vList.Add(currVertex)

                        End If

                    Else

                        'point is invalid, add nothing to the vertex list
                        vList.Add(Nothing)

                    End If

                    o = o + 1
                    If o = pointList.Count Then bEnd = True

                End While

                m = 0
                If vList.Count > 1 Then

                    'loop for all vertices in the list
                    Dim vPrev As clsVertex = Nothing
                    Dim bEnd2 As Boolean = False
                    Dim vAll As New List(Of clsVertex)

                    For Each vCurrent As clsVertex In vList

                        ' Same collapsing as in processPolylines: repeated vertices and runs of
                        ' Nothing become one entry each.
                        If Not vCurrent Is vPrev Then
                            vAll.Add(vCurrent)
                            vPrev = vCurrent
                        End If

                    Next

                    Dim edges As New List(Of clsHEdge)
                    Dim edgeAll As New Collection

                    ' A ring needs at least three entries; with two, no segment is inserted for
                    ' this feature.
                    If vAll.Count > 2 Then

                        'use first vertex as a reference point
                        firstVertex = vAll.Item(0)
                        startVertex = firstVertex

                        For l = 1 To vAll.Count - 1

                            'start new edge
                            currVertex = vAll.Item(l)

                            If Not currVertex Is Nothing Then

                                'if start vertex is valid and current vertex is not the same as
                                'start vertex, insert vertex (currVertex) to TIN
                                If Not firstVertex Is Nothing Then

                                    'if startVertex is not set to a valid vertex
                                    'set it to the first vertex (firstVertex)
                                    If startVertex Is Nothing Then startVertex = firstVertex

                                    'if firstVertex is not the same point as the currVertex, insert segment from first vertex (firstVertex)
                                    'to the current vertex (currVertex) in TIN
                                    If Not firstVertex Is currVertex Then
                                        ' Here firstVertex holds the previous valid vertex, while
                                        ' startVertex keeps the first vertex of the ring so the
                                        ' ring can be closed later.
                                        retCode = insertSegment(firstVertex, currVertex, lastVertexIndex, edges)
                                        If retCode < 0 Then

                                            processPolygons = retCode
                                            GoTo exit_function

                                        End If
                                    End If

                                    'set preVertex to the last valid vertex
                                    prevVertex = currVertex

                                End If

                                'advance to the next point in the polygon
                                firstVertex = currVertex

                            Else

                                'currVertex is Nothing
                                'before setting firstVertex to Nothing, check if startVertex is equal to PrevVertex.
                                'This will order the polygon - start edge will begin at the same vertex where last edge
                                'will end.
                                If Not startVertex Is prevVertex Then

                                    'close current polygon loop
                                    'if start vertex is valid and current vertex is not the same as
                                    'on the left side of the polygon, insert vertex (prevVertex) to TIN
                                    If Not startVertex Is Nothing And Not prevVertex Is Nothing Then
                                        ' Closes the ring from its last valid vertex back to its
                                        ' start. This is skipped when the two are the same vertex.
                                        retCode = insertSegment(prevVertex, startVertex, lastVertexIndex, edges)
                                        If retCode < 0 Then

                                            processPolygons = retCode
                                            GoTo exit_function

                                        End If
                                    End If

                                End If

                                'reset start, first and prev vertices to nothing
                                startVertex = Nothing
                                firstVertex = Nothing
                                prevVertex = Nothing

                                'edge list contains all triangles to the left of the edge or
                                'all triangles to the right on the edge. This describes polygon. Each polygon should 
                                'have its own list of edges
                                If edges.Count > 1 Then
                                    ' A ring piece with a single edge is dropped here. Polylines
                                    ' keep runs of one edge.
                                    edgeAll.Add(edges)
                                End If

                                'reset edge count to 0
                                edges = New List(Of clsHEdge)

                            End If

                        Next l

                    End If

                    'edges list is not list of edges which describes one polygon with clockwise or counterclockwise
                    'edge orientation, but mixed TIN edges: (a) edges to the right of the polygon
                    'and (b) edges to the left of the polygon. It depends if breakline is in/soft or out/soft type
                    'We need to separate TIN edges into their own cluster and order them in the way that edge list
                    'index increases and connectivity between edges is established through matching from and to vertices

                    'edges whose twin edge is in the same list of polygon edges
                    Dim twinList As New List(Of clsHEdge)
                    Dim edgeAllSort As New Collection

                    'Each edge list should be separated to contain edges either from one of the sides of the edge
                    '(a) left (b) right
                    For Each edgeList In edgeAll

                        'add edge list to the collection of lists
                        Dim listSort As List(Of clsHEdge)
                        Dim lastIndex As Integer
                        Dim currEdge As clsHEdge

                        listSort = New List(Of clsHEdge)
                        lastIndex = edgeList.Count - 1
                        currEdge = edgeList.Item(edgeList.Count - 1)

                        ' Works like a stack. An edge that is the twin of the next edge, or of the
                        ' last edge kept in listSort, cancels with it, and both go to twinList.
                        ' Example: a, b, b', c with b' the twin of b leaves listSort = a, c and
                        ' twinList = b, b'. This loop empties edgeList as it runs.
                        While edgeList.Count > 1

                            If edgeList.Item(0).twinHE Is edgeList.Item(1) Then
                                twinList.Add(edgeList.Item(0))
                                edgeList.RemoveAt(0)
                                twinList.Add(edgeList.Item(0))
                                edgeList.RemoveAt(0)
                            Else
                                If listSort.Count > 0 Then
                                    If edgeList.Item(0).twinHE Is listSort.Item(listSort.Count - 1) Then

                                        twinList.Add(edgeList.Item(0))
                                        edgeList.RemoveAt(0)
                                        twinList.Add(listSort.Item(listSort.Count - 1))
                                        listSort.RemoveAt(listSort.Count - 1)

                                    Else
                                        listSort.Add(edgeList.Item(0))
                                        edgeList.RemoveAt(0)
                                    End If
                                Else
                                    listSort.Add(edgeList.Item(0))
                                    edgeList.RemoveAt(0)
                                End If
                            End If

                        End While

                        'at this point we have sorted edge list (listSort) and unprocessed list (edgeList).
                        'if there is only one element in unprocessed list, we need to attach it to the sorted list
                        If edgeList.Count = 1 Then
                            ' The leftover edge is checked against both ends of listSort because
                            ' the ring wraps around.
                            If edgeList.Item(0).twinHE Is listSort.Item(0) Then
                                twinList.Add(listSort.Item(0))
                                listSort.RemoveAt(0)
                                twinList.Add(edgeList.Item(0))
                                edgeList.RemoveAt(0)
                            ElseIf edgeList.Item(0).twinHE Is listSort.Item(listSort.Count - 1) Then
                                twinList.Add(edgeList.Item(0))
                                edgeList.RemoveAt(0)
                                twinList.Add(listSort.Item(listSort.Count - 1))
                                listSort.RemoveAt(listSort.Count - 1)
                            Else
                                listSort.Add(edgeList.Item(0))
                                edgeList.RemoveAt(0)
                            End If
                        End If

                        'we have processed all edges, now check if sorted edge list
                        'starts where it ends. If not, chances are that first and last segment are
                        'twins.
                        Dim bReversed As Boolean = False
                        ' The cleaned ring can also double back across its start, so twin pairs at
                        ' both ends are removed again and again until the ends no longer match.
                        While bReversed = False

                            If listSort.Count > 1 Then
                                If listSort.Item(listSort.Count - 1).twinHE Is listSort.Item(0) Then
                                    twinList.Add(listSort.Item(listSort.Count - 1))
                                    listSort.RemoveAt(listSort.Count - 1)
                                    twinList.Add(listSort.Item(0))
                                    listSort.RemoveAt(0)
                                Else
                                    bReversed = True
                                End If
                            Else
                                bReversed = True
                            End If

                        End While

                        ' A cluster reduced to one edge or none is dropped.
                        If listSort.Count > 1 Then
                            edgeAllSort.Add(listSort)
                        End If

                    Next

                    'here we have collection of sorted clusters of edges sharing similar trait
                    'cluster collection edgeAllSort contains clusters of edges which represent polygon.
                    'In this area we identify outer and inner rings. We need to process single clusters
                    'and identify clusters of edges representing inner ring of outer ring of the
                    'polygon

                    'We need to sort collections into ordered lists of topologically structured clusters.
                    'If we are processing derivative counterclockwise polygon and there are n such polygons
                    'in the TIN with the same liner feature index and the outer ring index, we need to identify 
                    'n outer rings, with k-possible polygons with inner ring

                    'All polygon with the same feature index are of the same type.
                    'weparate processing for polygons that represent in/soft or out/soft breakline


                    '#2
                    'type of procedure - procedute must handle the case when polygon has one or more inner
                    'rings. We need to make sure that inner ring vertices also have exit edges and that exit
                    'edge for the inner ring does not represent chain.

                    'Exterior - hard breakline - derivative clockwise and inner island polygon algorithms
                    'Interior - hard breakline - derivative counterclockwise and outer island polygon algorithms
                    'When using exterior edges for island polygons in and soft breakline, use interior edge
                    'for the internal ring
                    'When using interior edges for exterior polygons in and soft breakline, use exterior edge
                    'for the internal ring

                    'Create collection of edges (edgeList3) which contains
                    'clusters of edges which are sequential with respect to edge index - Type 3

                    Dim edgeList3 As New Dictionary(Of clsHEdge, List(Of clsHEdge))
                    For Each edgeList1 As List(Of clsHEdge) In edgeAllSort

                        'create temporary cluster list
                        Dim edge As clsHEdge
                        Dim edgeListIndex As List(Of Integer)
                        Dim vertex As Integer
                        Dim edgeVertexList As List(Of Integer)

                        edgeListIndex = New List(Of Integer)
                        edgeVertexList = New List(Of Integer)

                        'process individual edgeList1 cluster. Create edge list which contains
                        'common edges - edges that share common star node (vStar)
                        For Each edge In edgeList1
                            ' v2 is the end vertex index of the half-edge.
                            vertex = edge.v2

                            'create temporary lists of vertices
                            If edgeListIndex.Contains(vertex) Then

                                'vertex is a part of the shared vertex list - edge represents outgoing
                                'vertex star
                                If Not edgeVertexList.Contains(vertex) Then
                                    edgeVertexList.Add(vertex)
                                End If

                            Else

                                'add vertex to the list of all vertices
                                edgeListIndex.Add(vertex)

                            End If
                        Next edge

                        'as a result of the previous procedure we have two lists:
                        '(a) list of all vertices - edgeListIndex
                        '(b) list of shared vertices - edgeVertexList which represent outgoing star of the vertex

                        'Algorithms for the types of edges where edgeVertexList has at least one element
                        If edgeVertexList.Count > 0 Then

                            'process the sub-lists and create edgeList3 collection. Each elements of the
                            'edgeList3 is a key-value pair, where key is outgoing edge and value is the list of
                            'edges which create the polygon in which key is involved.
                            Dim edgeListStar As New List(Of clsHEdge)
                            Dim edgeStarVertex As clsHEdge = Nothing
                            Dim iStar As Integer = 0
                            Dim iCount As Integer = 1
                            Dim bNext As Boolean = False
                            Dim edgeKey As clsHEdge

                            'processing algorithm
                            'loop 1 - while edgeList1.count > 0

                            While edgeList1.Count > 0

                                ' iStar never changes from 0, so edges are taken strictly from the
                                ' front of the sorted cluster and edgeList1 shrinks by one on each
                                ' pass until it is empty.
                                Dim edge1 As clsHEdge = edgeList1.Item(iStar)

                                'we are either processing outside of the edge star in which case the vertex v2
                                'does not appear in the list, or outgoing edge star
                                If edgeVertexList.Contains(edge1.v2) = False Then

                                    'current edge is outside edge star, or we are not creating new edge
                                    'star
                                    If bNext Then
                                        ' bNext True means a ring is open, so the edge is appended
                                        ' to it.
                                        edgeListStar.Add(edge1)
                                    Else

                                        If edgeList3.Count > 0 Then
                                            For Each item As KeyValuePair(Of clsHEdge, List(Of clsHEdge)) In edgeList3

                                                edgeKey = item.Key

                                                If Not edgeKey Is edgeStarVertex Then

                                                    'edge star participates in new rings - check
                                                    'edgestar v2 index should be equal to current
                                                    'edge v1 index
                                                    If edgeKey.v2 = edge1.twinHE.v2 Then
                                                        edgeListStar = item.Value
                                                        ' Removing from edgeList3 inside its For Each works
                                                        ' only because Exit For follows at once; advancing
                                                        ' the Dictionary enumerator after Remove would
                                                        ' throw.
                                                        edgeList3.Remove(edgeKey)
                                                        edgeListStar.Add(edge1)
                                                        bNext = True
                                                        Exit For
                                                    End If

                                                End If

                                            Next
                                        End If

                                        ' No stored ring continues at this edge, so a new ring
                                        ' starts with it.
                                        If bNext = False Then
                                            edgeListStar = New List(Of clsHEdge)
                                            edgeListStar.Add(edge1)
                                            bNext = True
                                        End If

                                    End If

                                Else

                                    'edge is part of the sharing star
                                    If bNext Then

                                        'if we are processing list of shared vertices then we are
                                        'processing new polygon. We have more than one 
                                        'So all ok
                                        edgeListStar.Add(edge1)

                                        'add new star out edge to the list of out going edges
                                        If edgeList3.ContainsKey(edge1) = False Then edgeList3.Add(edge1, edgeListStar)

                                        'create new star edge list
                                        edgeListStar = New List(Of clsHEdge)
                                        bNext = False

                                    Else

                                        'current edge belongs to the shared star which was already processed.
                                        'otherwise this edge would not be identified as part of the star
                                        Dim bNewStar As Boolean = False
                                        If edgeList3.Count > 0 Then
                                            For Each item As KeyValuePair(Of clsHEdge, List(Of clsHEdge)) In edgeList3

                                                edgeKey = item.Key

                                                If Not edgeKey Is edgeStarVertex Then

                                                    'edge star participates in new rings - check
                                                    'edgestar v2 index should be equal to current
                                                    'edge v1 index
                                                    If edgeKey.v2 = edge1.twinHE.v2 Then
                                                        edgeListStar = item.Value
                                                        ' Same rule as above: edgeList3 is changed by Remove
                                                        ' and Add and then left by Exit For, so the
                                                        ' enumerator is never advanced after the change.
                                                        edgeList3.Remove(edgeKey)
                                                        edgeListStar.Add(edge1)
                                                        If edgeList3.ContainsKey(edge1) = False Then edgeList3.Add(edge1, edgeListStar)
                                                        edgeListStar = New List(Of clsHEdge)
                                                        bNext = False
                                                        bNewStar = True
                                                        Exit For
                                                    End If

                                                End If

                                            Next
                                        End If

                                        ' No stored ring can be resumed, so this edge alone forms
                                        ' a one-edge ring keyed by itself.
                                        If bNewStar = False Then

                                            edgeListStar = New List(Of clsHEdge)
                                            edgeListStar.Add(edge1)

                                            If edgeList3.ContainsKey(edge1) = False Then edgeList3.Add(edge1, edgeListStar)
                                            edgeListStar = New List(Of clsHEdge)
                                            bNext = False

                                        End If

                                    End If

                                End If

                                ' edgeStarVertex remembers the edge just consumed, so the next
                                ' pass does not resume the ring keyed by it.
                                edgeStarVertex = edgeList1.Item(iStar)
                                edgeList1.RemoveAt(iStar)

                            End While

                            'collection should have last element which is hanging
                            If edgeListStar.Count > 0 Then edgeList3.Add(edgeStarVertex, edgeListStar)

                        Else

                            'if list of vertices which represent outgoing star list is 0
                            'we are processing the case when there is only one polygon made of edges
                            'which have same index

                            edgeList3.Add(edgeList1.Item(edgeList1.Count - 1), edgeList1)

                        End If

                    Next edgeList1

                    'create collection of edges and points rings, elements of the collection are lists of points
                    Dim edgeList2 As New Dictionary(Of clsHEdge, List(Of clsVertex))

                    'we construct list of polygon edges - ring like structures and
                    'their associated points list
                    For Each item As KeyValuePair(Of clsHEdge, List(Of clsHEdge)) In edgeList3

                        'current outgoing edge in the edge star with corresponding list of edges
                        'which are part of polygon ring
                        Dim edgei As clsHEdge = item.Key
                        Dim listEdges As List(Of clsHEdge) = item.Value
                        Dim pointsList As List(Of clsVertex)

                        'create vertices list for the current edge - this is general
                        'procedure both for the interior and exterior edges. In the case of Interior edge
                        'star, we have outer ring, in case of exterior rings we have island
                        'polygon, or exterior ring vertices list. Procedure cycles through the edge
                        'list, creates associated vertices list and calculates if
                        'input polygon represents exterior or outer polygon. In this loop we have
                        'a chance to step in to the inner ring polygon rings. If the polygon contains
                        'starNode (outgoing edge with corresponding polygon rings, we will get in
                        'this procedure different list of edges and corresponding vertices list.
                        'We will do pointer adjustments based on the vertices list.
                        If True Then

                            pointsList = New List(Of clsVertex)
                            For Each edgei1 As clsHEdge In listEdges
                                ' v2 is a 1-based position in _vList, hence the minus one. Each
                                ' ring vertex is the end vertex of one of its edges.
                                pointsList.Add(_vList.Item(edgei1.v2 - 1))
                            Next edgei1

                            edgeList2.Add(edgei, pointsList)

                        End If

                    Next item

                    'edgeList2 collection contains all edges and their corresponding vertices list
                    'We need to find exterior and outer polygones. In addition to that, we need to
                    'update pointers only for exterior polygons (island algorithm) or only for
                    'for outer polygons
                    For Each item As KeyValuePair(Of clsHEdge, List(Of clsHEdge)) In edgeList3

                        'current outgoing edge in the edge star with corresponding list of edges
                        'which are part of polygon ring
                        Dim edgei As clsHEdge = item.Key
                        Dim pointsList As List(Of clsVertex)
                        Dim listEdges As List(Of clsHEdge)
                        Dim bExt As Boolean

                        ' Both dictionaries have the same keys, because edgeList2 was filled from
                        ' edgeList3 above.
                        pointsList = edgeList2(edgei)
                        listEdges = edgeList3(edgei)

                        ' Rings of two points or fewer are skipped completely. Their edges are
                        ' neither typed nor reset here.
                        If pointsList.Count > 2 Then

                            'find exterior polygon rings
                            Dim bUpdate As Boolean
                            bExt = isExterior(pointsList)
                            ' bUpdate ends True only when isExterior returns False and
                            ' isThereOuterRing finds no outer ring for this key. Together with
                            ' edgeSide it picks the half that gets edgeType: In with True and Out
                            ' with False type the twin, In with False and Out with True type the
                            ' ring edge itself, and Both types both halves. Any other edgeSide
                            ' types nothing and leaves the index at lastVertexIndex.
                            bUpdate = False

                            'correction for the case when polygon has outer ring.
                            If bExt = False Then

                                'code for the case when polygon has inner island in
                                'one corner only, which happens at the TIN border
                                'Outer island case should be treated in the same way as
                                'in case when island triangle is somewhere in the mesh. 
                                'When TIN mesh has inner and outer rings
                                If isThereOuterRing(edgei, edgeList2) Then
                                    bUpdate = False
                                Else
                                    bUpdate = True
                                End If

                            End If

                            'reset flags
                            For Each edgei1 As clsHEdge In listEdges
                                ' An edge whose twin is tagged with this feature and sits in the
                                ' same ring runs back along the same segment. Both halves get
                                ' index 0 here, so none of the side branches below types them.
                                If edgei1.twinHE.index = lastVertexIndex Then
                                    If listEdges.Contains(edgei1.twinHE) Then
                                        edgei1.index = 0
                                        edgei1.twinHE.index = 0
                                    End If
                                End If
                            Next edgei1

                            'correction for the case when polygon has outer ring.
                            'If there is one outer ring AND inner island in
                            'one corner only on the TIN border
                            If edgeSide = "In" Then

                                'for in/soft breaklines we should process either
                                'a) outer ring or
                                'b) outer ring and TIN border
                                If bUpdate Then

                                    'Internal algorithm is the correct outer algorithm
                                    For i = 0 To listEdges.Count - 1

                                        If listEdges.Item(i).index = lastVertexIndex Then
                                            listEdges.Item(i).index = 0
                                            ' Only the twin half is typed in this branch; the ring
                                            ' edge keeps its previous edgeType.
                                            listEdges.Item(i).twinHE.edgeType = edgeType
                                        End If

                                    Next i

                                Else

                                    'process all ring polygons on the external exterior algorithm
                                    For i = 0 To listEdges.Count - 1

                                        'process true exterior/island polygons. These polygons do not
                                        'border TIN
                                        If listEdges.Item(i).index = lastVertexIndex Then
                                            listEdges.Item(i).index = 0
                                            listEdges.Item(i).edgeType = edgeType
                                        End If

                                        'this loop fixes edge between internal ring
                                        'and structural BC vertex
                                    Next i

                                End If

                            ElseIf edgeSide = "Out" Then

                                'correction for the case when polygon has outer ring.
                                If bUpdate Then

                                    'Process outer ring and border of TIN polygons.
                                    'both internal and external algorithms is the same
                                    For i = 0 To listEdges.Count - 1

                                        'process all island polygons and
                                        'polygons which border TIN
                                        If listEdges.Item(i).index = lastVertexIndex Then
                                            listEdges.Item(i).index = 0
                                            listEdges.Item(i).edgeType = edgeType
                                        End If

                                    Next i

                                Else

                                    'process all ring polygons
                                    'external exterior algorithm
                                    For i = 0 To listEdges.Count - 1

                                        'process only inside edges of true 
                                        'island polygons and except
                                        'polygons which border TIN border
                                        If listEdges.Item(i).index = lastVertexIndex Then
                                            listEdges.Item(i).index = 0
                                            ' Only the twin half is typed in this branch; the ring
                                            ' edge keeps its previous edgeType.
                                            listEdges.Item(i).twinHE.edgeType = edgeType
                                        End If

                                    Next i

                                End If

                            ElseIf edgeSide = "Both" Then

                                'doesnt matter which ring
                                'run on both algorithms
                                For i = 0 To listEdges.Count - 1

                                    'exterior reset
                                    If listEdges.Item(i).index = lastVertexIndex Then
                                        listEdges.Item(i).index = 0
                                        listEdges.Item(i).edgeType = edgeType
                                        ' Both halves get the same type.
                                        listEdges.Item(i).twinHE.edgeType = edgeType
                                    End If

                                Next i

                            End If

                        End If

                    Next item

                    ' Twin pairs were taken out of the rings above. Setting their index to 0 keeps
                    ' them from being treated as breakline segments of this feature.
                    For i = 0 To twinList.Count - 1
                        twinList.Item(i).index = 0
                    Next i

                End If

            End While

            If progress Then
                frmProg.Hide()
                Application.DoEvents()
            End If

            'assign function return
            processPolygons = -_vList.Count

        Catch ex As Exception
            tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "processPolygons", False)
            processPolygons = 1000099
        End Try

        'Each function should have only one exit point. This return can be
        'triggered for the error codes
exit_function:

    End Function
#End Region

End Class
