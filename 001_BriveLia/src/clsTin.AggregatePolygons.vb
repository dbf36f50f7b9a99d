Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class clsTin

#Region "Aggregate Polygons Execution Function"
    ' used to automatically convert to polygon format with triangles

    ' aggTol -- max allowed length for a transformed edge
    ' return codes:
    '   negative total num of ngons written out
    '   1000001 -- User interrupt
    '   1000099 -- error

    Public Function wAggregatePolygons(ByVal outFileName As String, ByVal aggTol As Double, ByRef frmProg As frmRun) As Integer

        Dim outF As BinaryWriter
        ' FileMode.Create truncates an existing file. BinaryWriter writes the count as a 4-byte
        ' Integer and each coordinate as an 8-byte Double.
        outF = New BinaryWriter(File.Open(outFileName, FileMode.Create))

        Dim processStack As List(Of clsTriangle) = New List(Of clsTriangle)
        Dim processing As Boolean = False
        Dim currTriangle As clsTriangle = Nothing
        Dim testTri As clsTriangle = Nothing
        Dim bStandAlone As Boolean = False
        Dim numTris As Integer = 0

        Dim triEdge As clsHEdge
        Dim ngonHEList As List(Of clsHEdge)
        Dim currVertex As clsVertex
        Dim processList As List(Of clsTriangle)
        Dim triCount As Integer
        Dim edgeCount As Integer
        Dim numAggEdges As Integer
        Dim midIndex As Integer
        Dim fromList As Boolean
        Dim loopCount As Integer
        Dim startHE As clsHEdge
        Dim nextHE As clsHEdge
        Dim testHE As clsHEdge
        Dim ngonBuildStarted As Boolean
        Dim newNGon As Dictionary(Of Integer, List(Of clsHEdge))
        Dim vLink As clsVertex
        Dim ngonStartIndex As Integer
        Dim ngonKEntry As KeyValuePair(Of Integer, List(Of clsHEdge))
        Dim numVertices As Integer
        Dim skipEntry As KeyValuePair(Of Integer, List(Of clsHEdge))
        Dim newHE As clsHEdge
        Dim processTri As clsTriangle

        Try


            ' The flag is set when a progress window is supplied. Every progress update and cancel
            ' test depends on it.
            If Not frmProg Is Nothing Then
                bStandAlone = True
            End If

            'INITIALIZE---------------------------------------------------------------

            If bStandAlone Then
                frmProg.initStep("Aggregate - step 1 of 5", "Processing", 1, 5, 1)
                ' default is one level of stepping
                frmProg.Show()
                ' DoEvents lets the window paint and the Cancel button register before the long
                ' passes start.
                Application.DoEvents()
            End If

            triCount = 0

            'set all triangles in DA to 0
            For triIndex As Integer = 0 To _tList.Count - 1
                ' Clearing inDA keeps states left over from an earlier run from affecting this
                ' one.
                _tList(triIndex).inDA = 0
            Next

            'SPECIAL CASE FOR INNER NGON WITH ALL MARKED BORDER -----------------------

            'find the ngons that are closed to the border ( all edges are perpendicular to the border)
            'will make an easy first case
            'also reduce time spent on the important code below

            processList = New List(Of clsTriangle)

            ' The fill is seeded from the triangle of vertex 1's half edge. _vList must hold at
            ' least two vertices and that vertex must have he set, otherwise the call returns
            ' 1000099.
            currVertex = _vList(1)
            currTriangle = currVertex.he.triangle
            processList.Add(currTriangle)
            ' Marking the triangle before processing keeps it from being queued twice.
            currTriangle.inDA = -1


            Do While processList.Count > 0

                If Not currTriangle.he.twinHE Is Nothing Then
                    If (currTriangle.he.twinHE.edgeType = 0) And (currTriangle.he.twinHE.triangle.inDA = 0) Then
                        testTri = currTriangle.he.twinHE.triangle
                        ' A neighbour that has any type 2 edge is neither marked nor queued, so
                        ' the fill stops there.
                        If testTri.he.edgeType = 2 Or testTri.he.nextHE.edgeType = 2 _
                      Or testTri.he.nextHE.nextHE.edgeType = 2 Then
                        Else
                            currTriangle.he.twinHE.triangle.inDA = -1
                            processList.Add(currTriangle.he.twinHE.triangle)
                        End If
                    End If
                End If

                If Not currTriangle.he.nextHE.twinHE Is Nothing Then
                    If (currTriangle.he.nextHE.twinHE.edgeType = 0) And (currTriangle.he.nextHE.twinHE.triangle.inDA = 0) Then
                        testTri = currTriangle.he.nextHE.twinHE.triangle
                        If testTri.he.edgeType = 2 Or testTri.he.nextHE.edgeType = 2 _
                      Or testTri.he.nextHE.nextHE.edgeType = 2 Then
                        Else
                            currTriangle.he.nextHE.twinHE.triangle.inDA = -1
                            processList.Add(currTriangle.he.nextHE.twinHE.triangle)
                        End If
                    End If
                End If

                If Not currTriangle.he.nextHE.nextHE.twinHE Is Nothing Then
                    If (currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0) And (currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0) Then
                        testTri = currTriangle.he.nextHE.nextHE.twinHE.triangle
                        If testTri.he.edgeType = 2 Or testTri.he.nextHE.edgeType = 2 _
                      Or testTri.he.nextHE.nextHE.edgeType = 2 Then
                        Else
                            currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = -1
                            processList.Add(currTriangle.he.nextHE.nextHE.twinHE.triangle)
                        End If
                    End If
                End If

                ' currTriangle is only reassigned while the queue still has entries, so the loop
                ' ends once the queue is empty.
                processList.RemoveAt(0)
                If processList.Count > 0 Then
                    currTriangle = processList(0)
                End If

            Loop

            'SPLIT INNER AND BORDER DEPENDANT ON PROCESSES----------------------------
            ' break the list into inner and border set
            ' do the inner set processes first and in their entirety
            ' do the border set later

            'process triangles and find ngon sets

            'INNER LIST
            For triIndex As Integer = 0 To _tList.Count - 1

                ' Only triangles whose three vertices all lie above _initNum are handled. The same
                ' filter is repeated in steps 2 to 4.
                If _tList(triIndex).he.v2 > _initNum And _tList(triIndex).he.nextHE.v2 > _initNum And _tList(triIndex).he.nextHE.nextHE.v2 > _initNum Then

                    If _tList(triIndex).he.edgeType > 0 Or _tList(triIndex).he.nextHE.edgeType > 0 Or _tList(triIndex).he.nextHE.nextHE.edgeType > 0 Then

                        'check if not included and is inner triangle
                        currTriangle = _tList(triIndex)
                        'saftey
                        If currTriangle.inDA = 0 Then
                            processStack.Add(currTriangle)
                            testTri = currTriangle
                            currTriangle.inDA = 1
                            ' processing is only set when a new seed is taken. An already visited
                            ' triangle leaves it False, so the loop below is skipped.
                            processing = True
                        End If

                        'PROCESS LOOP iterate through the triangle stack-------------------------------
                        'while there are more stack members
                        '   for the first available triangle in the stack
                        '       add all valid neighbour triangles to the stack
                        '       mark the base triangle as processed
                        Do While processing

                            'add triangles, edge count / 2 = num of triangles sharing an edge
                            '   all inner triangles on stack
                            If currTriangle.he.edgeType = 0 And currTriangle.he.twinHE.triangle.inDA = 0 Then
                                ' Marking before adding keeps each triangle in processStack only
                                ' once. Type 0 edges are expected to have a twin, since its
                                ' triangle is read without a null test.
                                currTriangle.he.twinHE.triangle.inDA = 1
                                processStack.Add(currTriangle.he.twinHE.triangle)
                            End If
                            If currTriangle.he.nextHE.edgeType = 0 And currTriangle.he.nextHE.twinHE.triangle.inDA = 0 Then
                                currTriangle.he.nextHE.twinHE.triangle.inDA = 1
                                processStack.Add(currTriangle.he.nextHE.twinHE.triangle)
                            End If
                            If currTriangle.he.nextHE.nextHE.edgeType = 0 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                                currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 1
                                processStack.Add(currTriangle.he.nextHE.nextHE.twinHE.triangle)
                            End If

                            ' Despite its name, processStack is used first in, first out.
                            processStack.RemoveAt(0)

                            If processStack.Count > 0 Then
                                currTriangle = processStack(0)
                            Else
                                processing = False
                            End If
                        Loop
                        'PROCESS LOOP iterate through the triangle stack-------------------------------

                    End If
                End If
            Next

            'remove in processing flags
            For triIndex As Integer = 0 To _tList.Count - 1
                ' Triangles reached by the first fill were skipped by the inner pass because they
                ' were not at 0. Clearing them here makes them candidates for step 2, while inner
                ' triangles keep 1.
                If _tList(triIndex).inDA = -1 Then _tList(triIndex).inDA = 0
            Next

            If bStandAlone Then
                ' Cancel is only tested between steps, so a step already running always finishes
                ' first.
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wAggregatePolygons", False)
                    outF.Close()
                    Return 1000001
                End If

                frmProg.updateProgress("Aggregate - step 2 of 5", "", 2)
            End If

            'MARK AGGREGATE EDGES ADD IN INNER LIST-----------------------------------
            'first step
            'if there is more than one filled edge in a triangle mark the edges between filled egdes as not filled
            'make decision based on the length of the mean edge in relation to the allowed aggregation tolerance
            'processes iterates through triangles untill the triangle set is closed

            'issue: 
            'a triangle with two bordering triangles that will shortly appear in the next DA class should be considered
            'unfit for aggregation if the total for the set exceeds the aggtol

            currTriangle = Nothing
            For triIndex As Integer = 0 To _tList.Count - 1
                If _tList(triIndex).he.v2 > _initNum And _tList(triIndex).he.nextHE.v2 > _initNum And _tList(triIndex).he.nextHE.nextHE.v2 > _initNum Then

                    If _tList(triIndex).inDA = 0 Then

                        currTriangle = _tList(triIndex)
                        numAggEdges = 0

                        ' All three twins are read without a null test, so every triangle in range
                        ' must have a neighbour on each side.
                        If currTriangle.he.twinHE.edgeType > 0 Or currTriangle.he.nextHE.twinHE.edgeType > 0 Or currTriangle.he.nextHE.nextHE.twinHE.edgeType > 0 Then

                            If currTriangle.he.twinHE.edgeType > 0 Then numAggEdges = numAggEdges + 1
                            If currTriangle.he.nextHE.twinHE.edgeType > 0 Then numAggEdges = numAggEdges + 1
                            If currTriangle.he.nextHE.nextHE.twinHE.edgeType > 0 Then numAggEdges = numAggEdges + 1

                            'THIS PART OF CODE COULD STILL GENERATE LOSSY SHAPES
                            'maybe resolve by comparing area of the polygon formed by extending from the mid point of each aggregateable edge to neighbouring aggregated edges?
                            'that would be the area change of this part of the code
                            If numAggEdges = 3 Then
                                'all triangles edges are aggregted
                                'reduces nGon total by 1

                                currTriangle.inDA = 2

                                ' All three sides are cleared on both halves, so the triangle
                                ' joins all of its neighbours.
                                currTriangle.he.edgeType = 0
                                currTriangle.he.nextHE.edgeType = 0
                                currTriangle.he.nextHE.nextHE.edgeType = 0

                                currTriangle.he.twinHE.edgeType = 0
                                currTriangle.he.nextHE.twinHE.edgeType = 0
                                currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0

                            ElseIf numAggEdges = 2 Then
                                'two of the tri edges are aggregatble
                                'because they are marked aggregated they have a decision as two which one should live
                                'both arent removed even tho one will now be removed from the border
                                'because of the dependencies from its neighbour -- after this pass the border will be legal
                                'the second pass will address this issue

                                'Two aggregateable edges, base the decision of which one shall live on which one is smaller and compare that to the allowed tolerance
                                'alternate solution is to compare the areas of the resulting polygon, and chose the one with the smaller area change
                                'if the edge falls within the tolerance one of the edges remain aggregated

                                If currTriangle.he.twinHE.edgeType = 0 Then
                                    'neighbour triangle doesnt want this edge

                                    'check if the edge is shorter than the le and lo edge
                                    '       if shorter deemed expendable
                                    '       if longer than one of the other edges they survive
                                    Dim lengthHE As Double
                                    ' The side tested is the first one whose twin is type 0. It is
                                    ' dissolved only when strictly shorter than aggTol, so a
                                    ' length equal to aggTol is kept.
                                    lengthHE = currTriangle.he.edgeLength(_vList)

                                    If lengthHE < aggTol Then
                                        'edge can be aggregated

                                        currTriangle.inDA = 2

                                        currTriangle.he.edgeType = 2
                                        currTriangle.he.nextHE.edgeType = 0
                                        currTriangle.he.nextHE.nextHE.edgeType = 0
                                        currTriangle.he.nextHE.twinHE.edgeType = 0
                                        currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0

                                    End If
                                ElseIf currTriangle.he.nextHE.twinHE.edgeType = 0 Then
                                    'neighbour triangle doesnt want this edge

                                    'check if the edge is shorter than the le and lo edge
                                    '       if shorter deemed expendable
                                    '       if longer than one of the other edges they survive
                                    Dim lengthHE As Double
                                    lengthHE = currTriangle.he.nextHE.edgeLength(_vList)

                                    If lengthHE < aggTol Then
                                        'edge can be aggregated

                                        currTriangle.inDA = 2

                                        currTriangle.he.nextHE.edgeType = 2
                                        currTriangle.he.edgeType = 0
                                        currTriangle.he.nextHE.nextHE.edgeType = 0
                                        currTriangle.he.twinHE.edgeType = 0
                                        currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0

                                    End If

                                ElseIf currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0 Then
                                    'neighbour triangle doesnt want this edge

                                    'check if the edge is shorter than the le and lo edge
                                    '       if shorter deemed expendable
                                    '       if longer than one of the other edges they survive
                                    Dim lengthHE As Double
                                    lengthHE = currTriangle.he.nextHE.nextHE.edgeLength(_vList)

                                    If lengthHE < aggTol Then
                                        'edge can be aggregated

                                        currTriangle.inDA = 2

                                        currTriangle.he.nextHE.nextHE.edgeType = 2
                                        currTriangle.he.edgeType = 0
                                        currTriangle.he.nextHE.edgeType = 0
                                        currTriangle.he.twinHE.edgeType = 0
                                        currTriangle.he.nextHE.twinHE.edgeType = 0

                                    End If

                                End If

                            ElseIf numAggEdges = 1 Then
                                'one triangle edge is aggregatable
                                'this case is where we want to avoid a tri that has an edge that would be internally included if the border wasnt there.

                                'decision step if two edges other than the aggregable one are shorter than the transformed aggregable edge then the triangle will disappear
                                'if the transformed edge is shorter than all other edges it survives

                                If currTriangle.he.twinHE.edgeType > 0 And currTriangle.he.nextHE.twinHE.edgeType = 0 And currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0 Then
                                    'case 1, test edge is the twin
                                    '   potential new edge lengths for they edges that will be st to border

                                    Dim tLengthNew As Double
                                    Dim trLengthNew As Double
                                    Dim hiLengthNew As Double

                                    tLengthNew = currTriangle.he.nextHE.edgeLength(_vList)
                                    trLengthNew = currTriangle.he.nextHE.nextHE.edgeLength(_vList)

                                    ' Both other sides must be shorter than aggTol. Example: sides
                                    ' of 3 and 5 with aggTol 4 give a maximum of 5, so nothing
                                    ' changes. With aggTol 6 both sides become type 2.
                                    hiLengthNew = Math.Max(tLengthNew, trLengthNew)

                                    If hiLengthNew < aggTol Then
                                        'triangle acceptable, two its borderType edges are shorter than the aggegatable edge
                                        'case 1, test edge is the twin

                                        currTriangle.he.nextHE.edgeType = 2
                                        currTriangle.he.nextHE.nextHE.edgeType = 2
                                        ' The shared side is cleared only on the neighbour's half
                                        ' edge.
                                        currTriangle.he.twinHE.edgeType = 0

                                        currTriangle.inDA = 2

                                    End If
                                ElseIf currTriangle.he.twinHE.edgeType = 0 And currTriangle.he.nextHE.twinHE.edgeType > 0 And currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0 Then
                                    'case 2, test edge is the nextDir edge

                                    Dim t As Double
                                    Dim trLengthNew As Double
                                    Dim hiLengthNew As Double

                                    t = currTriangle.he.edgeLength(_vList)
                                    trLengthNew = currTriangle.he.nextHE.nextHE.edgeLength(_vList)

                                    hiLengthNew = Math.Max(t, trLengthNew)

                                    If hiLengthNew < aggTol Then
                                        'triangle acceptable, two its borderType edges are shorter than the aggegatable edge

                                        currTriangle.he.edgeType = 2
                                        currTriangle.he.nextHE.nextHE.edgeType = 2
                                        currTriangle.he.nextHE.twinHE.edgeType = 0
                                        currTriangle.inDA = 2

                                    End If
                                ElseIf currTriangle.he.twinHE.edgeType = 0 And currTriangle.he.nextHE.twinHE.edgeType = 0 And currTriangle.he.nextHE.nextHE.twinHE.edgeType > 0 Then
                                    'case 3, test edge is the second nextDir edge

                                    Dim t As Double
                                    Dim trLengthNew As Double
                                    Dim hiLengthNew As Double

                                    t = currTriangle.he.edgeLength(_vList)
                                    trLengthNew = currTriangle.he.nextHE.edgeLength(_vList)

                                    hiLengthNew = Math.Max(t, trLengthNew)

                                    If hiLengthNew < aggTol Then
                                        'triangle acceptable, two its borderType edges are shorter than the aggegatable edge

                                        currTriangle.he.edgeType = 2
                                        currTriangle.he.nextHE.edgeType = 2
                                        currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0
                                        currTriangle.inDA = 2

                                    End If
                                End If

                            End If


                        End If

                    End If
                End If
            Next

            If bStandAlone Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wAggregatePolygons", False)
                    outF.Close()
                    Return 1000001
                End If

                frmProg.updateProgress("Aggregate - step 3 of 5", "", 3)
            End If

            'MARK AGGREGATE EDGES ADD IN BORDER LIST-----------------------------------

            For triIndex As Integer = 0 To _tList.Count - 1
                If _tList(triIndex).he.v2 > _initNum And _tList(triIndex).he.nextHE.v2 > _initNum And _tList(triIndex).he.nextHE.nextHE.v2 > _initNum Then

                    'find untested triangles
                    If _tList(triIndex).inDA = 0 Then

                        currTriangle = _tList(triIndex)

                        ' Triangles still at 0 whose three neighbours all keep their shared edge
                        ' are absorbed here. Only the neighbours' halves are cleared.
                        If currTriangle.he.twinHE.edgeType > 0 And currTriangle.he.nextHE.twinHE.edgeType > 0 And currTriangle.he.nextHE.nextHE.twinHE.edgeType > 0 Then
                            currTriangle.inDA = 2

                            currTriangle.he.twinHE.edgeType = 0
                            currTriangle.he.nextHE.twinHE.edgeType = 0
                            currTriangle.he.nextHE.nextHE.twinHE.edgeType = 0
                        End If
                    ElseIf _tList(triIndex).inDA = 2 Then

                        currTriangle = _tList(triIndex)

                        ' This applies to triangles marked 2 in step 2 that have one or two
                        ' neighbours in the inner set (inDA 1) and the rest at 0. The triangle
                        ' goes back to 0, the sides facing inner neighbours are marked 2 on the
                        ' neighbour's half edge, and the other sides are cleared. All three or no
                        ' inner neighbours leave it at 2.
                        If currTriangle.he.twinHE.triangle.inDA = 1 And currTriangle.he.nextHE.twinHE.triangle.inDA = 0 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                            ' Reverting inDA here is seen by triangles visited later in this same
                            ' loop, so the result depends on the order of _tList.
                            currTriangle.inDA = 0

                            currTriangle.he.twinHE.edgeType = 2
                            currTriangle.he.nextHE.edgeType = 0
                            currTriangle.he.nextHE.nextHE.edgeType = 0

                        ElseIf currTriangle.he.twinHE.triangle.inDA = 0 And currTriangle.he.nextHE.twinHE.triangle.inDA = 1 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                            currTriangle.inDA = 0

                            currTriangle.he.nextHE.twinHE.edgeType = 2
                            currTriangle.he.edgeType = 0
                            currTriangle.he.nextHE.nextHE.edgeType = 0

                        ElseIf currTriangle.he.twinHE.triangle.inDA = 0 And currTriangle.he.nextHE.twinHE.triangle.inDA = 0 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 1 Then
                            currTriangle.inDA = 0

                            currTriangle.he.nextHE.nextHE.twinHE.edgeType = 2
                            currTriangle.he.edgeType = 0
                            currTriangle.he.nextHE.edgeType = 0

                        ElseIf currTriangle.he.twinHE.triangle.inDA = 1 And currTriangle.he.nextHE.twinHE.triangle.inDA = 1 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 0 Then
                            currTriangle.inDA = 0

                            currTriangle.he.twinHE.edgeType = 2
                            currTriangle.he.nextHE.twinHE.edgeType = 2
                            currTriangle.he.nextHE.nextHE.edgeType = 0

                        ElseIf currTriangle.he.twinHE.triangle.inDA = 0 And currTriangle.he.nextHE.twinHE.triangle.inDA = 1 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 1 Then
                            currTriangle.inDA = 0

                            currTriangle.he.edgeType = 0
                            currTriangle.he.nextHE.twinHE.edgeType = 2
                            currTriangle.he.nextHE.nextHE.twinHE.edgeType = 2

                        ElseIf currTriangle.he.twinHE.triangle.inDA = 1 And currTriangle.he.nextHE.twinHE.triangle.inDA = 0 And currTriangle.he.nextHE.nextHE.twinHE.triangle.inDA = 1 Then
                            currTriangle.inDA = 0

                            currTriangle.he.nextHE.edgeType = 0
                            currTriangle.he.twinHE.edgeType = 2
                            currTriangle.he.nextHE.nextHE.twinHE.edgeType = 2

                        End If
                    End If
                End If
            Next

            If bStandAlone Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wAggregatePolygons", False)
                    outF.Close()
                    Return 1000001
                End If

                frmProg.updateProgress("Aggregate - step 4 of 5", "", 4)
            End If

            'BUILD AND WRITE NGONS----------------------------------------------------
            '   steps:
            '       find a triangle with an aggregatable inner edge
            '       add all member edges to the initial list of possible ngon edges
            '       remove the edges that are aggregateable until all members are border edges
            '       three or more circuits possible in the list as a result of aggregatable edges

            'current output format for the ngons does not directly line up with the requested output format
            'secondary code will fixup the structure
            ' additions will consist of converting the output type and writing out the length of the list and a 0 @ end of list


            ' for each circuit found
            '   grab each mid point and create a ngon for it
            '   dump the ngon

            '   dump all non processed edges
            '       cur vertex least greatest low X


            'find start point for a ngon
            '   traverse southwards from the SW end and NW ends of the NGon
            '   treat like a seriesof LineStrings sharing verticies
            '   keep list of processed edges, step through them as well
            '   if in a linestring return to start of line
            '   start at first 'good' triangle going to first 'good' vertex
            '   if dont get another vertex that is unprocessed find a new starting triangle



            ngonHEList = New List(Of clsHEdge)
            triEdge = Nothing
            nextHE = Nothing
            startHE = Nothing
            testHE = Nothing
            processing = False

            ' Every triangle in range with inDA above 0 seeds a new polygon. Merged triangles
            ' become -2, so each is written at most once.
            For triIndex As Integer = 0 To _tList.Count - 1

                ' make sure that triangle is not a border type
                If _tList(triIndex).he.v2 > _initNum And _tList(triIndex).he.nextHE.v2 > _initNum And _tList(triIndex).he.nextHE.nextHE.v2 > _initNum Then

                    If _tList(triIndex).inDA > 0 Then

                        currTriangle = _tList(triIndex)

                        ngonHEList = New List(Of clsHEdge)

                        'add all edges to the inital list of possible ngon edges
                        ngonHEList.Add(currTriangle.he)
                        ngonHEList.Add(currTriangle.he.nextHE)
                        ngonHEList.Add(currTriangle.he.nextHE.nextHE)
                        'begin at legit part of list
                        edgeCount = 2

                        'mark it as used
                        currTriangle.inDA = -2
                        processing = True

                    End If

                    ' processing is True only when this pass seeded a polygon. It is False again
                    ' after each inner loop.
                    If processing Then

                        'iterate through the ngon members removing the edges that are aggregatable
                        ' stop when each member path is left
                        loopCount = 0
                        ' Walk the boundary list as a ring. When the edge at edgeCount faces a
                        ' triangle with inDA above 0, that triangle is merged in: the shared edge
                        ' is replaced by the triangle's other two half edges, and any of them that
                        ' cancels against its neighbour in the list is dropped. loopCount counts
                        ' edges passed without a merge, so the loop ends after one full lap with
                        ' no change.
                        Do While processing

                            triEdge = ngonHEList(edgeCount)

                            'check twin triangle for inclusion in NGon
                            If triEdge.twinHE.triangle.inDA > 0 Then

                                testHE = ngonHEList(edgeCount).twinHE
                                currTriangle = testHE.triangle

                                If currTriangle.inDA > 0 Then

                                    'variables are set correctly and code is correct....
                                    If edgeCount > 0 Then
                                        'edgeCount-- IS THE STARTING POSITION FOR THE CURRENT HE
                                        If ngonHEList(edgeCount - 1).twinHE Is testHE.nextHE Then
                                            'remove currHE and testHE.nextHE from current HE list
                                            ngonHEList(edgeCount) = testHE.nextHE.nextHE
                                            ngonHEList.RemoveAt(edgeCount - 1)
                                            edgeCount = edgeCount - 1
                                        Else
                                            'remove testHE and testHE.nextHE from current HE list
                                            ngonHEList(edgeCount) = testHE.nextHE
                                            ' Otherwise the slot takes testHE.nextHE, and
                                            ' testHE.nextHE.nextHE is tested against the following
                                            ' edge, which is index 0 when at the end of the list.
                                            ' A match removes that edge; without a match the half
                                            ' edge is inserted after the slot.
                                            If edgeCount = ngonHEList.Count - 1 Then
                                                nextHE = ngonHEList(0)
                                                If testHE.nextHE.nextHE.twinHE Is nextHE Then
                                                    ngonHEList.Remove(nextHE)
                                                    ' Removing index 0 shifts every entry left by one,
                                                    ' so edgeCount is decremented to keep pointing at
                                                    ' the edge just placed.
                                                    edgeCount = edgeCount - 1
                                                Else
                                                    edgeCount = edgeCount + 1
                                                    ngonHEList.Insert(edgeCount, testHE.nextHE.nextHE)
                                                End If
                                            Else
                                                nextHE = ngonHEList(edgeCount + 1)
                                                If testHE.nextHE.nextHE.twinHE Is nextHE Then
                                                    ngonHEList.Remove(nextHE)
                                                Else
                                                    edgeCount = edgeCount + 1
                                                    ngonHEList.Insert(edgeCount, testHE.nextHE.nextHE)
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' At index 0 the previous edge is the last entry of the
                                        ' list, since the list is treated as a ring.
                                        If ngonHEList(ngonHEList.Count - 1).twinHE Is testHE.nextHE Then
                                            'remove currHE and testHE.nextHE from current HE list
                                            ngonHEList(edgeCount) = testHE.nextHE.nextHE
                                            ngonHEList.RemoveAt(ngonHEList.Count - 1)
                                        Else
                                            'remove testHE and testHE.nextHE from current HE list
                                            ngonHEList(edgeCount) = testHE.nextHE
                                            If edgeCount = ngonHEList.Count - 1 Then
                                                nextHE = ngonHEList(0)
                                                If testHE.nextHE.nextHE.twinHE Is nextHE Then
                                                    ngonHEList.Remove(nextHE)
                                                    edgeCount = edgeCount - 1
                                                Else
                                                    edgeCount = edgeCount + 1
                                                    ngonHEList.Insert(edgeCount, testHE.nextHE.nextHE)
                                                End If
                                            Else
                                                nextHE = ngonHEList(edgeCount + 1)
                                                If testHE.nextHE.nextHE.twinHE Is nextHE Then
                                                    ngonHEList.Remove(nextHE)
                                                Else
                                                    edgeCount = edgeCount + 1
                                                    ngonHEList.Insert(edgeCount, testHE.nextHE.nextHE)
                                                End If
                                            End If
                                        End If
                                    End If
                                    'ENDOF code has been checked

                                    loopCount = 0
                                    ' The merged triangle is marked -2 so it can never be merged a
                                    ' second time. loopCount restarts because the list has
                                    ' changed.
                                    currTriangle.inDA = -2
                                Else
                                    'triangle is on border, skip

                                    If edgeCount = ngonHEList.Count - 1 Then
                                        edgeCount = 0
                                    Else
                                        edgeCount = edgeCount + 1
                                    End If

                                End If
                            Else
                                If edgeCount = ngonHEList.Count - 1 Then
                                    edgeCount = 0
                                Else
                                    edgeCount = edgeCount + 1
                                End If

                                loopCount = loopCount + 1
                            End If

                            ' if the list has stabalized then the ngon is complete -- append / make list with every edge in it out
                            ' in code used below, only stop when all edges are removed from the list -- 
                            '   *the one above has been changed to allow skipping of linestrings
                            '   *I dont know of this code below has been changed
                            If loopCount > ngonHEList.Count Then processing = False

                        Loop

                        'dump the ngon
                        '   mark the edges as non aggregatable

                        For midIndex = 0 To ngonHEList.Count - 1
                            ' Every edge left on the boundary is kept as type 2 on this side.
                            triEdge = ngonHEList(midIndex)
                            triEdge.edgeType = 2
                        Next


                        'traverse the ngonHEList, reordering if necessary
                        '   creating a new dictionary of ngons
                        '   rule -- only dump at the end of each set
                        'CAUTION -- the logic for the dump output might seem weird, it changes depending on the previous and current state -- look carefully before making changes [changed something]

                        Dim ngonList As List(Of clsHEdge)
                        ngonList = New List(Of clsHEdge)
                        newNGon = New Dictionary(Of Integer, List(Of clsHEdge))

                        fromList = False
                        If ngonHEList.Count > 0 Then

                            Do While ngonHEList.Count > 0
                                triEdge = ngonHEList(0)

                                If Not (triEdge.twinHE.edgeType = 2) Then

                                    If fromList Then
                                        ngonList.Add(triEdge)
                                    Else

                                        ' A run whose first edge has a twin v2 equal to a stored
                                        ' chain's end key continues that chain instead of starting
                                        ' a new one.
                                        If newNGon.ContainsKey(triEdge.twinHE.v2) Then
                                            'pick up an existing ngon that terminates on the   and append to it
                                            ngonList = newNGon(triEdge.twinHE.v2)
                                            newNGon.Remove(triEdge.twinHE.v2)
                                            ngonList.Add(triEdge)
                                            fromList = True
                                        Else
                                            'create the
                                            ngonList = New List(Of clsHEdge)
                                            ngonList.Add(triEdge)
                                            fromList = True

                                        End If
                                    End If
                                    ngonHEList.RemoveAt(0)

                                Else
                                    ' edge is a ngon end case ( border as end case for now )

                                    If fromList Then
                                        ' Dictionary.Add throws on a duplicate key, so two chains
                                        ' ending at the same vertex raise an exception and the
                                        ' call returns 1000099.
                                        newNGon.Add(ngonList(ngonList.Count - 1).v2, ngonList)
                                        ngonList = New List(Of clsHEdge)
                                        fromList = False
                                    End If
                                    ngonHEList.RemoveAt(0)

                                End If

                            Loop

                            If ngonList.Count > 0 Then
                                ' The chain still open when the list runs out is stored only if no
                                ' other chain already ends at the same vertex. Otherwise it is not
                                ' written.
                                If Not newNGon.ContainsKey(ngonList(ngonList.Count - 1).v2) Then
                                    newNGon.Add(ngonList(ngonList.Count - 1).v2, ngonList)
                                End If
                            End If

                        End If


                        'code to traverse the ngon dictionary, build ngons from all of the subsets and output them
                        ngonStartIndex = 0

                        vLink = Nothing
                        ngonBuildStarted = False

                        'initial count
                        numVertices = 0

                        'find the start of a valid ngon subset

                        'cheap test to avoid failed dictionary key test condition
                        If newNGon.Count > 1 Then
                            For Each ngonKEntry In newNGon

                                ngonStartIndex = ngonKEntry.Key

                                ' The start chain is found by following links. If the end vertex
                                ' of the current start lies on another chain, that chain becomes
                                ' the start and the search repeats. It stops at a chain whose end
                                ' vertex lies on no other chain.
                                Do While ngonBuildStarted = False

                                    ' v2 values are 1-based, so v2 - 1 is the position in _vList.
                                    ' This also means every key is at least 1.
                                    vLink = _vList(ngonStartIndex - 1)
                                    ngonBuildStarted = True

                                    For Each entry As KeyValuePair(Of Integer, List(Of clsHEdge)) In newNGon
                                        If entry.Key <> ngonStartIndex Then

                                            ngonList = entry.Value
                                            If vertexInRing(vLink, ngonList) Then
                                                ngonStartIndex = entry.Key
                                                ngonBuildStarted = False
                                                Exit For 'use first found entry
                                            End If

                                        End If
                                    Next

                                Loop

                                ' The inner loop only ends with ngonBuildStarted True, so the
                                ' outer loop only ever runs its first entry.
                                If ngonBuildStarted Then Exit For
                            Next
                        End If


                        For Each entry As KeyValuePair(Of Integer, List(Of clsHEdge)) In newNGon
                            ngonList = entry.Value
                            ' Each chain contributes one point per edge plus one separator pair.
                            ' The final +1 below adds the closing pair. Example: chains of 4 and 3
                            ' edges give (4+1)+(3+1)+1 = 10.
                            numVertices = numVertices + ngonList.Count + 1
                        Next

                        'final adjustment to open the ngon list(ngons are expected to repeat their start point as their end point before the 0 0 placeholder)
                        numVertices = numVertices + 1
                        'write it out
                        outF.Write(numVertices)


                        If newNGon.Count > 1 Then
                            'write out NGonStart
                            ngonList = newNGon(ngonStartIndex)

                            For vIndex As Integer = 0 To ngonList.Count - 1
                                'out put the start and end vertex

                                outF.Write(_vList(ngonList(vIndex).v2 - 1).x)
                                outF.Write(_vList(ngonList(vIndex).v2 - 1).y)
                            Next

                            outF.Write(_dZero)
                            outF.Write(_dZero)
                        End If

                        For Each skipEntry In newNGon

                            If Not skipEntry.Key = ngonStartIndex Then
                                'write out other entries in the dictionary
                                ngonList = skipEntry.Value

                                For vIndex As Integer = 0 To ngonList.Count - 1
                                    'out put the start and end vertex

                                    outF.Write(_vList(ngonList(vIndex).v2 - 1).x)
                                    outF.Write(_vList(ngonList(vIndex).v2 - 1).y)
                                Next

                                outF.Write(_dZero)
                                outF.Write(_dZero)
                            End If

                        Next

                        'write zero to close it
                        outF.Write(_dZero)
                        outF.Write(_dZero)

                        ' This counts polygons written, not triangles. It is returned negated so
                        ' it cannot clash with the positive status codes.
                        numTris = numTris + 1

                    End If
                End If
            Next

            If bStandAlone Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "wAggregatePolygons", False)
                    outF.Close()
                    Return 1000001
                End If

                frmProg.updateProgress("Aggregate - step 5 of 5", "", 5)
            End If

            'FINALIZE----------------------------------------------------------------
            'make sure all aggregateable triangles' edges are setting correctly in the TIN data structure

            For triIndex As Integer = 0 To _tList.Count - 1
                ' Unlike the earlier passes, this range test compares against the constant 4
                ' instead of _initNum.
                If _tList(triIndex).he.v2 > 4 And _tList(triIndex).he.nextHE.v2 > 4 And _tList(triIndex).he.nextHE.nextHE.v2 > 4 Then

                    'make sure status enumeration is in the correct range
                    If _tList(triIndex).inDA < 0 Or _tList(triIndex).inDA > 1 Then
                        'shouldnt happen but will happen in the situation where the triangle set is isolated by linestrings / hole shaped islands?
                        _tList(triIndex).inDA = 1
                    End If

                    If _tList(triIndex).inDA > 0 Then
                        'its an aggregated triangle but its edges are so marked

                        'heS set to 0 when analyzed and processed indepently

                        processTri = _tList(triIndex)
                        newHE = processTri.he

                        ' Any kept edge is forced to 2 on both halves.
                        If newHE.edgeType > 0 Then
                            newHE.edgeType = 2
                            newHE.twinHE.edgeType = 2
                        End If
                        If newHE.nextHE.edgeType > 0 Then
                            newHE.nextHE.edgeType = 2
                            newHE.nextHE.twinHE.edgeType = 2
                        End If
                        If newHE.nextHE.nextHE.edgeType > 0 Then
                            newHE.nextHE.nextHE.edgeType = 2
                            newHE.nextHE.nextHE.twinHE.edgeType = 2
                        End If

                    End If
                End If
            Next

            If bStandAlone Then
                ' The window is hidden rather than closed, so the caller still owns it.
                frmProg.Hide()
            End If

            ' output as triangles later
            'stuff them in the _tList rather than make a new list to save memory

            outF.Close()

            ' return the number of ngons written out
            Return -numTris

        Catch exc As Exception
            ' Any exception, including a missing twin or a duplicate chain key, is logged with the
            ' version string and reported as 1000099.
            ET_WriteLogEntry("!" & exc.Message & ET_GetVerString(), "wAggregatePolygons", False)
            outF.Close()
            Return 1000099

        End Try

    End Function

#End Region

End Class
