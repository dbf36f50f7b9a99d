Option Strict Off
Option Explicit On

Imports System.IO
Partial Public Class clsTin

   ''' <summary>
   ''' Extract a Triangle Network from a Triangulated Irregular Network.
   ''' </summary>
   ''' <param name="triFileName">The name of the Triangle File to be created.</param>
   ''' <param name="frmProg">A reference to the progress form</param>
   ''' <returns>System.Int32.</returns>
   Public Function wTriangles(ByVal triFileName As String, ByRef frmProg As frmRun) As Integer

      ' File.Open is outside the Try, so a failure to create the file reaches the caller as an
      ' exception instead of 1000099. FileMode.Create replaces any existing file.
      Dim wTri As New System.IO.BinaryWriter(File.Open(triFileName, FileMode.Create))
      Dim trienum As Integer
      Dim t As clsTriangle
      Dim r As Integer
      Dim iStep As Integer, skip As Integer
      Dim showProgress As Boolean = False

      trienum = 0
      Try

         'If frmProg exists, show progress
         If Not frmProg Is Nothing Then showProgress = True

         'If running with progress form
         If showProgress Then
            ' skip must come back non-zero: trienum Mod skip below would throw on zero and end
            ' with 1000099.
            tCommon.getProgressParam(_dtriangles, iStep, skip)
            'figure out max step value for showing progress on form
            frmProg.initStep("Processing Triangles", "", 0, iStep, skip)
            'show the forms
            frmProg.Show()
            System.Windows.Forms.Application.DoEvents()
         End If

         Dim min As Double = Math.Floor(Math.Log10(Me._vList.Count - 4))

         'Write out the header data
         'Some Triangle API's (such as ArcView 3.x ) actually plot the
         'extreme points to establish the dimensions.
         wTri.Write(_xmin)
         wTri.Write(_ymin)
         wTri.Write(_zmin)
         wTri.Write(_xmax)
         wTri.Write(_ymax)
         ' Header: Double x/y (8 bytes) and Single z (4 bytes), 40 bytes for all six; triangle
         ' records follow directly.
         wTri.Write(_zmax)

         'Write out the data
         For r = 0 To _tList.Count - 1

            'Check the progress form for cancel
            If showProgress Then
               ' Polling follows trienum, the count written, so invalid triangles do not advance
               ' it; while trienum rests on a multiple of skip the check repeats every pass.
               If trienum Mod skip = 0 Then
                  If frmProg.cancelPressed Then
                     tCommon.ET_WriteLogEntry("User interrupt", "wTriangles", False)
                     wTri.Close()
                     Return 1000001
                  Else
                     frmProg.updateProgress("", "", trienum)
                  End If
               End If
            End If

            t = _tList.Item(r)
            'If inDA is > 0 then it is valid
            If t.inDA > 0 Then
               ' Vertex IDs are 1-based, hence v2 - 1. Corners go out in half-edge cycle order, so
               ' each triangle keeps its winding.
               wTri.Write(_vList.Item(t.he.v2 - 1).x)
               wTri.Write(_vList.Item(t.he.v2 - 1).y)
               wTri.Write(_vList.Item(t.he.v2 - 1).z)
               wTri.Write(_vList.Item(t.he.nextHE.v2 - 1).x)
               wTri.Write(_vList.Item(t.he.nextHE.v2 - 1).y)
               wTri.Write(_vList.Item(t.he.nextHE.v2 - 1).z)
               wTri.Write(_vList.Item(t.he.nextHE.nextHE.v2 - 1).x)
               wTri.Write(_vList.Item(t.he.nextHE.nextHE.v2 - 1).y)
               wTri.Write(_vList.Item(t.he.nextHE.nextHE.v2 - 1).z)
               trienum += 1
            End If
         Next
         If showProgress Then frmProg.Hide()
         wTri.Close()
         ' Success returns the negated count written; e.g. 250 triangles returns -250. Cancel
         ' returns 1000001, an exception 1000099.
         Return 0 - trienum
      Catch ex As Exception
         tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "wTriangles", False)
         wTri.Close()
         Return 1000099
      End Try
   End Function

   ''' <summary>
   ''' Creates a Concave Hull.  This may involve long edges in the boundry, so is not
   ''' really suitable for connectivity analysis.
   ''' </summary>
   ''' <param name="dDist">Distance in meter between vertecies.  Vertecies with edges whoose length is shorter
   ''' than the specified value are ignored</param>
   ''' <param name="outFileName">Name of the Binary Shapefile that shall be created</param>
   ''' <param name="frmProg">A reference to the progress form</param>
   ''' <returns>System.Int32.</returns>
   Public Function wConcaveHull(ByVal dDist As Double, ByVal outFileName As String, ByRef frmProg As frmRun) As Integer
      ' Peels the valid region inward: the longest boundary edge over dDist is taken repeatedly
      ' and its triangle set to inDA 0, until no candidate is left. inDA 0 means outside and above
      ' 0 inside; the result is written as one ring.
      Dim hEdge As clsHEdge
      Dim firstV2 As Integer = 0
      Dim nextV2 As Integer = 0
      Dim eList As New List(Of clsHEdge)
      Dim vList As New List(Of clsEdge)
      Dim numRings As Integer
      Dim he As clsHEdge
      Dim dLen As Double
      Dim bDone As Boolean
      Dim wEd As System.IO.BinaryWriter
      Dim iRing As Integer = 0
      Dim lRet As Integer
      Dim ed As clsEdge
      Dim hBndry As clsHEdge
      Dim vBndry As clsVertex
      Dim existed As Boolean
      Dim lEd As clsEdge
      Dim i As Integer
      Dim nextBndry As clsHEdge
      Dim delBndryB As Boolean
      Dim oBndry As clsHEdge
      Dim bndryV2 As Integer
      Dim newEd As clsEdge
      Dim addedToList As Boolean
      Dim k As Integer, j As Integer
      Dim showProgress As Boolean = False

      Try
         'If frmProg exists, show progress
         If Not frmProg Is Nothing Then showProgress = True

         'If running with progress form
         If showProgress Then
            'figure out max step value for showing progress on form
            frmProg.initStep("Creating Concave Hull - step 1 of 3", "Processing", 1, 3, 1)
            'show the forms
            frmProg.Show()
            System.Windows.Forms.Application.DoEvents()
         End If

         'Find the first vertex that has a triangle on one side but not the other
         'That will be our boundry
         'Note that this assumes that all boundries are *above* zero.
         'and that a value below zero will e ona boundry.
         'After the first edge is found the code follows it all around.
         vBndry = _vList(1)
         hEdge = vBndry.he
         ' _vList(1) is vertex ID 2. Rotating with twinHE.nextHE.nextHE keeps v2 fixed and steps
         ' to the next half-edge ending at the same vertex. This loop ends only on a half-edge
         ' with no twin, so that vertex must lie on the outer edge of the mesh; otherwise it
         ' circles forever.
         Do Until hEdge.twinHE Is Nothing
            hEdge = hEdge.twinHE.nextHE.nextHE
         Loop
         hEdge = hEdge.nextHE
         nextV2 = hEdge.v2
         firstV2 = nextV2

         'Now find first accetable edge
         Do Until hEdge.triangle.inDA = 0 And hEdge.twinHE.triangle.inDA > 0
            hEdge = hEdge.twinHE.nextHE.nextHE
         Loop

         'Find the length of the first edge
         dLen = edgeLength(hEdge)

         'Add edge if long enought
         If dLen > dDist Then
            ed = New clsEdge(hEdge.twinHE)
            ed.edgeLength = dLen
            vList.Add(ed)
         End If

         'Now, find any other hEdges that form the outer boundry
         'Step through all remaining half edges in the circulator...
         bDone = False
         hBndry = hEdge.twinHE
         ' Walks the boundary one vertex at a time: the inner loop circles the current end vertex
         ' for the next outside half-edge ending there, then its twin moves on to the next vertex.
         ' It stops on returning to firstV2, whose edge was handled above, so the boundary must be
         ' one closed loop through firstV2.
         Do Until bDone
            Do Until hBndry.triangle.inDA = 0 And hBndry.twinHE.triangle.inDA > 0
               hBndry = hBndry.twinHE.nextHE.nextHE
            Loop
            'Grab the vertex ID for the end of that half-edge
            nextV2 = hBndry.v2
            'Is this the start of the circulator?  If so, continue
            If nextV2 = firstV2 Then
               'All edges in the circulator have been found
               bDone = True
            Else
               'Check the length of this half-edge
               dLen = edgeLength(hBndry)
               If dLen > dDist Then
                  lEd = New clsEdge(hBndry.twinHE)
                  lEd.edgeLength = dLen
                  'Find the spot in our edge list where this goes.
                  existed = False
                  ' vList stays sorted longest first; a new edge goes before the first shorter
                  ' one, so equal lengths keep arrival order. Each insert scans the list, so cost
                  ' grows with the square of the candidate count.
                  For i = 0 To vList.Count - 1
                     'If this edge is longer than the other edge
                     'then insert it here
                     If lEd.edgeLength > vList(i).edgeLength Then
                        vList.Insert(i, lEd)
                        existed = True
                        Exit For
                     End If
                  Next i

                  'If it goes at the end of the list, then add it
                  If existed = False Then vList.Add(lEd)

               End If
               'Next half-edge
               hBndry = hBndry.twinHE
            End If
         Loop

         If showProgress Then
            'Check for cancel
            If frmProg.cancelPressed Then
               tCommon.ET_WriteLogEntry("User interrupt", "wConcaveHull", False)
               Return 1000001
            Else
               frmProg.updateProgress("Creating Concave Hull - step 2 of 3", "", 2)
            End If
         End If

         'Perform remaining passes until no items are left in the list
         Do Until vList.Count = 0

            he = vList(0).hEdge
            'What is the first vertex on this boundry?
            bndryV2 = he.nextHE.v2
            hBndry = he.nextHE
            nextBndry = hBndry
            delBndryB = False
            bDone = False

            'if inDA of triangle is 0 or inDA of potential new triangle is < 0 then delete this boundry
            If nextBndry.triangle.inDA <= 0 Then delBndryB = True : bDone = True
            ' Circle the vertex opposite the edge. If any triangle around it is already outside,
            ' peeling this triangle would make the boundary touch itself at that vertex, so the
            ' edge is dropped and the triangle kept.
            Do Until bDone
               nextBndry = nextBndry.twinHE.nextHE.nextHE
               If nextBndry Is hBndry Then
                  'We've reached a triangle on each side of this boundry
                  bDone = True
               Else
                  If nextBndry.triangle.inDA <= 0 Then delBndryB = True : bDone = True
               End If
            Loop

            If delBndryB Then
               'Remove this boundry and get a new one
               vList.RemoveAt(0)
            Else
               ' Peeling sets the triangle to 0, so its two other edges become boundary edges.
               ' Each accepted entry removes one triangle and adds at most two entries, and a
               ' peeled triangle is never accepted again, so the loop ends.
               vList.RemoveAt(0)
               'Mark this triangle as being consumed
               he.triangle.inDA = 0
               'Add the new edge, if it's long enough.
               'This might be an existing boundry or a new one.  Either way, if it's long enought, it will
               'eventually be added to the boundry.

               oBndry = he.nextHE.twinHE
               ' oBndry is the twin on the neighbouring triangle, so the stored half-edge again
               ' has the still-valid triangle on its side. Edges not longer than dDist never enter
               ' the list and stay in the hull.
               dLen = edgeLength(oBndry)
               If dLen > dDist Then
                  newEd = New clsEdge(oBndry)
                  newEd.edgeLength = dLen
                  'Find the spot in our line list where this goes.
                  addedToList = False
                  For j = 0 To vList.Count - 1
                     'If the length of this line is longer than other line
                     'then insert it here
                     If newEd.edgeLength > vList(j).edgeLength Then
                        vList.Insert(j, newEd)
                        addedToList = True
                        Exit For
                     End If
                  Next j
                  'If it goes at the end of the list, then add it
                  If addedToList = False Then vList.Add(newEd)

               End If
               oBndry = he.nextHE.nextHE.twinHE
               dLen = edgeLength(oBndry)
               If dLen > dDist Then
                  newEd = New clsEdge(oBndry)
                  newEd.edgeLength = dLen
                  'Find the spot in our line list where this goes.
                  addedToList = False
                  For j = 0 To vList.Count - 1
                     'If the length of this line is longer than other line
                     'then insert it here
                     If newEd.edgeLength > vList(j).edgeLength Then
                        vList.Insert(j, newEd)
                        addedToList = True
                        Exit For
                     End If
                  Next j

                  'If it goes at the end of the list, then add it
                  If addedToList = False Then vList.Add(newEd)

               End If

            End If
         Loop

         If showProgress Then
            'Check for cancel
            If frmProg.cancelPressed Then
               tCommon.ET_WriteLogEntry("User interrupt", "wConcaveHull", False)
               Return 1000001
            Else
               frmProg.updateProgress("Creating Concave Hull - step 3 of 3", "", 3)
            End If
         End If

         'Now construct the halfedge list
         'Find a boundry half-edge on the exterior ring
         hBndry = _vList(firstV2 - 1).he

         Do Until hBndry.triangle.inDA = 0 And hBndry.twinHE.triangle.inDA > 0
            hBndry = hBndry.twinHE.nextHE.nextHE
         Loop

         'Add that one to the list
         eList.Add(hBndry)

         'Choose the next half-edge for this boundry
         nextBndry = hBndry.twinHE
         bDone = False
         Do Until bDone
            Do Until nextBndry.triangle.inDA = 0 And nextBndry.twinHE.triangle.inDA > 0
               nextBndry = nextBndry.twinHE.nextHE.nextHE
            Loop

            'Grab the vertex ID for the end of that half-edge
            nextV2 = nextBndry.v2

            'Is this the start of the circulator?  If so, continue
            If nextV2 = firstV2 Then
               'All edges in the circulator have been found
               bDone = True
            Else
               eList.Add(nextBndry)
               'Define the next boundry half-edge and repeat
               nextBndry = nextBndry.twinHE
            End If
         Loop

         ' The file is created only after the hull is complete, so an earlier cancel or exception
         ' leaves any existing file untouched.
         wEd = New System.IO.BinaryWriter(File.Open(outFileName, FileMode.Create))

         'Number of rings in this coverage
         numRings = 1

         'number of vertecies in the ring
         wEd.Write(eList.Count + 2)

         'The shp writer needs to repeat the first and list verticies
         For k = 0 To eList.Count - 1
            ' Each stored half-edge is an outside half-edge; writing its v2 gives every ring
            ' vertex once, starting at firstV2.
            wEd.Write(_vList.Item(eList.Item(k).v2 - 1).x)
            wEd.Write(_vList.Item(eList.Item(k).v2 - 1).y)

         Next
         ' The count written before the ring is eList.Count + 2: the ring's vertices plus these
         ' two (_dZero, _dZero) pairs; e.g. 10 boundary edges give 12.
         wEd.Write(_dZero)
         wEd.Write(_dZero)
         wEd.Write(_dZero)
         wEd.Write(_dZero)
         iRing = iRing + 1
         ' One ring per file, so success returns -1.
         lRet = 0 - iRing
         wEd.Close()

         If showProgress Then frmProg.Hide()
         Return lRet
      Catch ex As Exception
         tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "wConcaveHull", False)
         Return 1000099
      End Try
   End Function

   ''' <summary>
   ''' Create cluster polygons for each elevation.  Points (verticies) that are inside of valid triangles are the
   ''' center of these polygons.  These polygons are not guaranteed to be closed or non-overlapping with polygons
   ''' representing different elevations.  Eventually, the intent is to trim back these land polygons to leave
   ''' islands and bodies of water (negative polygons) in the file.
   ''' </summary>
   ''' <param name="dDist"> Maximum triangle side length in meters.  Higher resolution rasters have more triangles
   ''' and can have triangle side lengths of 3 to 5 meters.</param>
   ''' <param name="outFileName">The name of the Binary Shapefile to be created</param>
   ''' <param name="bRemoveHoles">If True, do not include any child polygons (holes, negative polygons and islands) </param>
   ''' <param name="frmProg">A reference to the progress form</param>
   ''' <returns>System.Int32.</returns>
   Function wClusterPolygons(ByVal dDist As Double, ByVal outFileName As String, ByVal bRemoveHoles As Boolean, ByRef frmProg As frmRun) As Integer

      ' inDA here means 0 unassigned, 3 and up a cluster ID, and -2 absorbed into a traced
      ' boundary; the last loop rewrites every value to 0 or 1.
      Dim curT As clsTriangle = Nothing
      Dim bIsland As Boolean = False
      Dim ringCnt As Integer = 0
      Dim showProgress As Boolean = False
      Dim dDistSq As Double, dMaxSide As Double
      Dim i As Integer
      Dim wClst As System.IO.BinaryWriter = Nothing
      Dim ed As clsHEdge, dLen As Double, aLen As Double
      Dim bDone As Boolean
      Dim outerRings As Dictionary(Of Integer, List(Of clsHEdge))
      Dim firstBndry As clsHEdge
      Dim lastBndry As clsHEdge = Nothing
      Dim nextBndry As clsHEdge
      Dim tList As List(Of clsTriangle)
      Dim nextTri As clsTriangle
      Dim t As Integer
      Dim x As Integer, y As Integer, z As Integer
      Dim bdryList As List(Of clsHEdge)
      Dim ringIsClosed As Boolean, addedToExistingList As Boolean
      Dim threshold As Integer, pt3 As Integer, v2ID As Integer, totPts As Integer
      Dim pStart As clsVertex = Nothing
      Dim dictRings As Dictionary(Of Integer, List(Of clsHEdge))
      Dim rList As List(Of clsHEdge)
      Dim edgeTypes As New Dictionary(Of clsHEdge, Integer)

      Try
         'If frmProg exists, show progress
         If Not frmProg Is Nothing Then showProgress = True

         'If running with progress form
         If showProgress Then
            'figure out max step value for showing progress on form
            frmProg.initStep("Creating Cluster Polygons - step 1 of 3", "Processing", 1, 3, 1)
            'show the forms
            frmProg.Show()
            System.Windows.Forms.Application.DoEvents()
         End If

         'Set all triangles in a zero polygon, meaning they've not yet been assigned to a
         'virtual island or lake
         For x = 0 To _tList.Count - 1
            ' This overwrites the flags that wTriangles and wConcaveHull read as inDA > 0, so
            ' those exports see this function's final markings if run after it.
            _tList(x).inDA = 0
         Next

         ' edgeLength2 is compared against this square; e.g. dDist 4 gives 16.
         dDistSq = dDist * dDist

         wClst = New System.IO.BinaryWriter(File.Open(outFileName, FileMode.Create))

         'Start polygon ID at 3 to eleminate the zero polygon and the "empty" polygon
         i = 3

         'Build list of triangles already found, that have been assigned this ID
         tList = New List(Of clsTriangle)

         ' IDs start at 3, clear of 0 (unassigned), -2 (traced) and 1 (the final marking).
         For x = 0 To _tList.Count - 1
            'Find all of the triangles that haven't been already assigned to an island
            If _tList(x).inDA = 0 Then
               'inDA is not assigned, so grab that one and start running it around looking for additional triangles below the given threshold

               'The code works best with a side length of about 4 meters or less, depending on resolution.  So, here is the place to check the side length
               curT = _tList(x)
               dMaxSide = curT.getMaxSideLength(_vList)
               ' Only a triangle with every side shorter than dDist can seed a cluster. Neighbours
               ' are then checked on their two sides away from the shared edge, so every triangle
               ' in a cluster has all sides shorter than dDist.
               If dMaxSide < dDist Then
                  'assign  triangle
                  curT.inDA = i

                  'Build a list of triangles that have been found but whose neighbors have not been evaluated yet
                  tList.Clear()
                  tList.Add(curT)

                  ' Breadth-first fill: a triangle is marked with i before it is queued, so the
                  ' inDA = 0 checks below never queue it twice. curT always holds tList(0), the
                  ' entry removed at the end of each pass.
                  Do Until tList.Count = 0

                     'Grab the first unprocessed tringle in the list
                     nextTri = curT

                     'Does twin triangle has already been evaluated?
                     pt3 = nextTri.he.twinHE.triangle.inDA
                     ' Any non-zero inDA, including another cluster's ID, stops the fill here.
                     If pt3 = 0 Then
                        'Evaluate twin triangle
                        ed = nextTri.he.twinHE.nextHE
                        dLen = ed.edgeLength2(_vList)

                        ed = ed.nextHE
                        aLen = ed.edgeLength2(_vList)
                        If dLen < dDistSq And aLen < dDistSq Then
                           'add twin triangle to cluster group
                           nextTri.he.twinHE.triangle.inDA = i
                           tList.Add(nextTri.he.twinHE.triangle)
                        End If
                     End If

                     'Does next triangle has already been evaluated?

                     pt3 = nextTri.he.nextHE.twinHE.triangle.inDA

                     If pt3 = 0 Then
                        'Evaluate next triangle
                        ed = nextTri.he.nextHE.twinHE.nextHE
                        dLen = ed.edgeLength2(_vList)

                        ed = ed.nextHE
                        aLen = ed.edgeLength2(_vList)
                        If dLen < dDistSq And aLen < dDistSq Then
                           'add next triangle to cluster group
                           nextTri.he.nextHE.twinHE.triangle.inDA = i
                           tList.Add(nextTri.he.nextHE.twinHE.triangle)
                        End If
                     End If

                     'Does previous triangle has already been evaluated?

                     pt3 = nextTri.he.nextHE.nextHE.twinHE.triangle.inDA

                     If pt3 = 0 Then
                        'Evaluate previous triangle
                        ed = nextTri.he.nextHE.nextHE.twinHE.nextHE
                        dLen = ed.edgeLength2(_vList)

                        ed = ed.nextHE
                        aLen = ed.edgeLength2(_vList)
                        If dLen < dDistSq And aLen < dDistSq Then
                           'add previous triangle to cluster group
                           nextTri.he.nextHE.nextHE.twinHE.triangle.inDA = i
                           tList.Add(nextTri.he.nextHE.nextHE.twinHE.triangle)
                        End If
                     End If

                     'Remove triangle from list of triangles in triangle fan
                     tList.RemoveAt(0)
                     'move on to the next triangle in the list

                     If tList.Count > 0 Then curT = tList(0)

                  Loop

                  ' A new ID is used only when the seed qualified; rejected seeds stay 0 unless a
                  ' later fill reaches them.
                  i = i + 1

               End If

            End If

         Next

         If showProgress Then
            'Check for cancel
            If frmProg.cancelPressed Then
               tCommon.ET_WriteLogEntry("User interrupt", "wClusterPolygons", False)
               wClst.Close()
               Return 1000001
            Else
               frmProg.updateProgress("Creating Cluster Polygons - step 2 of 3", "", 2)
            End If
         End If

         'Second pass to create outer boundry
         'This is done by searching for an edge and then "following" all of the exterior edges until
         'closed to find the first loop.
         'Then, any other loop is assumed to be an island (`peribraly).

         'Initialize a new List to hold the current ring
         bdryList = New List(Of clsHEdge)

         'New dictionary will hold outer ring ID and associated rings
         outerRings = New Dictionary(Of Integer, List(Of clsHEdge))

         'Initialize some other variables
         firstBndry = Nothing
         ed = Nothing
         nextBndry = Nothing
         lastBndry = Nothing
         bDone = False
         t = 0

         ' Triangles touching vertex IDs 1 to 4 are skipped. bDone marks that a seed was found in
         ' this pass; the trace loop leaves it False.
         For x = 0 To _tList.Count - 1
            'Find all of the triangles that haven't been already assigned to an island
            If _tList(x).he.v2 > 4 And _tList(x).he.nextHE.v2 > 4 And _tList(x).he.nextHE.nextHE.v2 > 4 Then
               'Don't consider triangles that have not been assinged.  Also, don't consider triangles that
               'consist of the first four verticies that make up the superstructure (initital square)

               If _tList(x).inDA > 0 Then
                  'Start with the i-th un-bounded triangle

                  curT = _tList(x)

                  'Save ID of the current island
                  i = curT.inDA

                  ' The trace starts from the seed's three half-edges, all with this cluster
                  ' inside, and z = 2, so the first edge examined is the last one.
                  bdryList = New List(Of clsHEdge)
                  bdryList.Add(curT.he)
                  bdryList.Add(curT.he.nextHE)
                  bdryList.Add(curT.he.nextHE.nextHE)
                  z = 2
                  curT.inDA = 0 - 2   '-2 is the indicator that this triangle is on the boundry
                  bDone = True
               End If

               If bDone Then

                  'The outerring edge list does not contain a valid ring.  Process it so that it does.

                  threshold = 0
                  ' Grows the ring by absorbing the neighbour across bdryList(z) when it has this
                  ' cluster's ID. bdryList is treated as circular: for z = 0 the previous entry is
                  ' the last one, and for the last z the following entry is bdryList(0). threshold
                  ' counts consecutive edges that could not grow, so the loop ends after one full
                  ' pass with no change.
                  Do While bDone
                     ed = bdryList(z)

                     If ed.twinHE.triangle.inDA = i Then
                        nextBndry = bdryList(z).twinHE
                        nextTri = nextBndry.triangle

                        'I'm really concearned that it's possible for a false positive to occur because this part of the code
                        'does not check to see if the next triangle is boundry triangle, but assumes that it is.  That means
                        'a virtual island may be created that includes an already processed triangle!

                        If nextTri.inDA = i Then
                           'Why do you keep starting over at 0?  I'm concerned that some boundries are skipped.
                           If z > 0 Then
                              ' If the neighbour's next edge is the twin of the previous entry,
                              ' that edge is now interior: the previous entry is removed and the
                              ' neighbour's third edge takes this place, so z moves back one.
                              If bdryList(z - 1).twinHE Is nextBndry.nextHE Then
                                 'Move up triangles around circle
                                 bdryList(z) = nextBndry.nextHE.nextHE
                                 'Remove previous edge
                                 bdryList.RemoveAt(z - 1)
                                 'set up for next one
                                 z = z - 1
                              Else
                                 ' Otherwise the neighbour's next edge replaces this entry, and
                                 ' its third edge either matches the following entry, and both are
                                 ' dropped as interior, or is inserted after this one.
                                 bdryList(z) = nextBndry.nextHE
                                 If z = bdryList.Count - 1 Then
                                    'The next boundry is the last one in the list.  So, THE PREVIOUS ONE is also the last one in the list.
                                    lastBndry = bdryList(0)
                                    ' Removing bdryList(0) shifts every index down by one, hence z
                                    ' - 1 in this branch; removing bdryList(z + 1) below needs no
                                    ' shift.
                                    If nextBndry.nextHE.nextHE.twinHE Is lastBndry Then
                                       'Remove this boundry because it is already done
                                       bdryList.Remove(lastBndry)
                                       'set up for next one
                                       z = z - 1
                                    Else
                                       z = z + 1
                                       bdryList.Insert(z, nextBndry.nextHE.nextHE)
                                    End If
                                 Else
                                    lastBndry = bdryList(z + 1)
                                    If nextBndry.nextHE.nextHE.twinHE Is lastBndry Then
                                       'Remove this boundry because it is already done
                                       bdryList.Remove(lastBndry)
                                    Else
                                       'set up for next entry
                                       z = z + 1
                                       bdryList.Insert(z, nextBndry.nextHE.nextHE)
                                    End If
                                 End If

                              End If

                           Else

                              ' With z = 0 the previous entry is the last one in the list;
                              ' removing it leaves z on the same entry.
                              If bdryList(bdryList.Count - 1).twinHE Is nextBndry.nextHE Then
                                 'Move up triangles around circle
                                 bdryList(z) = nextBndry.nextHE.nextHE
                                 'Remove last edge
                                 bdryList.RemoveAt(bdryList.Count - 1)

                              Else
                                 bdryList(z) = nextBndry.nextHE
                                 If z = bdryList.Count - 1 Then
                                    'The next boundry is the last one in the list.  So, THE PREVIOUS ONE is also the last one in the list.
                                    lastBndry = bdryList(0)
                                    If nextBndry.nextHE.nextHE.twinHE Is lastBndry Then
                                       'Remove this boundry because it is already done
                                       bdryList.Remove(lastBndry)
                                       'set up for next one
                                       z = z - 1
                                    Else
                                       z = z + 1
                                       bdryList.Insert(z, nextBndry.nextHE.nextHE)
                                    End If

                                 Else
                                    lastBndry = bdryList(z + 1)
                                    If nextBndry.nextHE.nextHE.twinHE Is lastBndry Then
                                       'Remove this boundry because it is already done
                                       bdryList.Remove(lastBndry)
                                    Else
                                       'set up for next entry
                                       z = z + 1
                                       bdryList.Insert(z, nextBndry.nextHE.nextHE)
                                    End If

                                 End If
                              End If

                           End If

                           ' Marking the absorbed triangle -2 keeps it from matching i again.
                           ' Triangles of this ID that the trace never reached keep i and can seed
                           ' another trace if they come later in _tList.
                           threshold = 0
                           'Set the triangles that have been processed to -2
                           'This so they are not picked up the next time, but are still valid triangles above sea level
                           nextTri.inDA = 0 - 2
                        Else
                           'Work to this triangle, then stop working with this z value
                           If z = bdryList.Count - 1 Then
                              z = 0
                           Else
                              z = z + 1
                           End If
                        End If
                     Else
                        'Triangle on other side of bndry does not match the current island ID
                        If z = bdryList.Count - 1 Then
                           z = 0
                        Else
                           z = z + 1
                        End If
                        threshold = threshold + 1
                     End If

                     If threshold > bdryList.Count Then bDone = False

                  Loop

                  'Set EdgeType for each edge in this list
                  For v2ID = 0 To bdryList.Count - 1
                     ed = bdryList(v2ID)
                     edgeTypes(ed) = ed.edgeType
                     ed.edgeType = i
                  Next

                  rList = New List(Of clsHEdge)
                  dictRings = New Dictionary(Of Integer, List(Of clsHEdge))

                  addedToExistingList = False

                  If bdryList.Count > 0 Then
                     'Note that all triangles that need to be wiped out have been.
                     'Loop though the bdryList until it is empty, creating bondary rings with the same EdgeType
                     Do Until bdryList.Count = 0

                        ed = bdryList(0)

                        'Get rid of all rings that have been picked up or processed already
                        'This does NOT delete the triangles that have been added to a polygon

                        If ed.twinHE.edgeType <> i Then
                           'this is on the exterior so it is added to the current outerRing list

                           If addedToExistingList Then
                              rList.Add(ed)
                           Else
                              'See if this starts a ring that has already started
                              If dictRings.ContainsKey(ed.twinHE.v2) Then
                                 rList = dictRings(ed.twinHE.v2)
                                 dictRings.Remove(ed.twinHE.v2)
                                 rList.Add(ed)
                                 addedToExistingList = True
                              Else
                                 rList = New List(Of clsHEdge)
                                 rList.Add(ed)
                                 addedToExistingList = True

                              End If
                           End If

                           bdryList.RemoveAt(0)

                        Else

                           'Holes within the perimiter are precessed here
                           'this does not delete the triangles that have been siurrounded, if any, that need to be deleted

                           If addedToExistingList Then

                              'Add it to the dictionary
                              dictRings.Add(rList(rList.Count - 1).v2, rList)

                              rList = New List(Of clsHEdge)
                              addedToExistingList = False
                           End If
                           'This is not an outer ring.
                           bdryList.RemoveAt(0)
                        End If

                     Loop

                     ' The last run is stored here; a clash with an existing key is only printed
                     ' to the debug output, and that run is not written.
                     If rList.Count > 0 Then
                        If dictRings.ContainsKey(rList.Item(rList.Count - 1).v2) Then
                           Debug.Print("Error adding ring - key=" & rList.Item(rList.Count - 1).v2)
                           Debug.Print("Coords=" & _vList(rList.Item(rList.Count - 1).v2 - 1).x & "," & _vList(rList.Item(rList.Count - 1).v2 - 1).y)
                        Else
                           dictRings.Add(rList.Item(rList.Count - 1).v2, rList)
                        End If

                     End If

                  End If

                  '**************************************************************
                  'Ok, now check to see if a list fell inside or outside of this one
                  'and set the inner(interior) and outer(exterior) rings accordingly
                  v2ID = 0
                  pStart = Nothing
                  ringIsClosed = False
                  totPts = 0

                  'find the first point in the list. Then, see if it falls withing any of the other outer rim lists.
                  'If it does not, then it is an outer ring.
                  'This assumes that there are not just points but also polygons in this list.

                  'loop though until a ring is found, then go on to the next ring

                  If dictRings.Count > 1 Then   'Don't try to close rings if there are no holes or islands
                     For Each ring As KeyValuePair(Of Integer, List(Of clsHEdge)) In dictRings

                        'See what is in this list.  Start with first point
                        v2ID = ring.Key
                        Do Until ringIsClosed
                           pStart = _vList(v2ID - 1)
                           'Get the vertex for this point and see if it is in any of the other polygons
                           ringIsClosed = True
                           For Each otherRing As KeyValuePair(Of Integer, List(Of clsHEdge)) In dictRings
                              If Not otherRing.Key = v2ID Then
                                 rList = otherRing.Value

                                 If vertexInRing(pStart, rList) Then
                                    'Yes, this position is a child
                                    'The primary ID of the first (exterior) ring
                                    'This is key to the dictionary, which contains all children rings
                                    v2ID = otherRing.Key
                                    ringIsClosed = False
                                    Exit For
                                 End If
                              End If

                           Next

                           'Repeat for all points until one is fount that is on the outer ring

                        Loop

                        If ringIsClosed Then Exit For

                     Next
                  End If

                  If bRemoveHoles = False Then
                     'So, now write all of the other lists out

                     For Each ring As KeyValuePair(Of Integer, List(Of clsHEdge)) In dictRings
                        'Add up all of the points so we can populate the total in the ring header
                        rList = ring.Value
                        ' Each ring contributes its vertices plus one (_dZero, _dZero) pair, and
                        ' the closing pair adds one more; e.g. rings of 10 and 4 edges give 11 + 5
                        ' + 1 = 17.
                        totPts = totPts + rList.Count + 1
                     Next

                     totPts = totPts + 1

                     ' All rings of one cluster share this single count and record; the exterior
                     ' comes first when there is more than one ring.
                     wClst.Write(totPts)

                     'Write the exterior ring first
                     If dictRings.Count > 1 Then

                        rList = dictRings(v2ID)
                        For y = 0 To rList.Count - 1
                           pt3 = rList(y).v2
                           wClst.Write(_vList(pt3 - 1).x)
                           wClst.Write(_vList(pt3 - 1).y)
                        Next
                        wClst.Write(_dZero)
                        wClst.Write(_dZero)
                     End If

                     'And now, do the same for all of the children rings
                     For Each ring As KeyValuePair(Of Integer, List(Of clsHEdge)) In dictRings
                        If Not ring.Key = v2ID Then

                           rList = ring.Value
                           'And write child rings here
                           For y = 0 To rList.Count - 1
                              pt3 = rList(y).v2
                              wClst.Write(_vList(pt3 - 1).x)
                              wClst.Write(_vList(pt3 - 1).y)
                           Next

                           wClst.Write(_dZero)
                           wClst.Write(_dZero)
                        End If

                     Next

                     'And close that ring.
                     wClst.Write(_dZero)
                     wClst.Write(_dZero)

                     ringCnt = ringCnt + 1

                  Else
                     'Keep only the exterior ring of this island
                     If dictRings.Count > 1 Then
                        ' With bRemoveHoles the exterior rings are kept by trace (ringCnt), so a cluster
                        ' that seeds a second trace keeps both, and written only after all are traced.
                        rList = dictRings(v2ID)
                        outerRings.Add(ringCnt, rList)
                     Else
                        For Each ring As KeyValuePair(Of Integer, List(Of clsHEdge)) In dictRings
                           rList = ring.Value
                           outerRings.Add(ringCnt, rList)
                        Next
                     End If

                     ringCnt += 1
                  End If
               End If

            End If

            t = t + 1
         Next

         If bRemoveHoles Then

            'Write only the exterior rings that do not fall inside another exterior ring
            For Each ring As KeyValuePair(Of Integer, List(Of clsHEdge)) In outerRings
               ' A ring is dropped when its last vertex lies inside another kept exterior ring.
               ' ringCnt was counted per trace above, so the return value can exceed the rings
               ' written here.
               totPts = 0
               ringIsClosed = False
               y = ring.Key
               rList = ring.Value
               pStart = _vList(rList.Item(rList.Count - 1).v2 - 1)

               For Each otherRing As KeyValuePair(Of Integer, List(Of clsHEdge)) In outerRings
                  v2ID = otherRing.Key
                  If Not v2ID = y Then
                     bdryList = otherRing.Value
                     If vertexInRing(pStart, bdryList) Then
                        'Yes, this position is a child of the exterior ring
                        ringIsClosed = True
                        Exit For
                     End If
                  End If
               Next
               If ringIsClosed = False Then
                  ' The count covers the ring's vertices plus the two (_dZero, _dZero) pairs
                  ' below; e.g. 10 edges give 12.
                  totPts = rList.Count + 2
                  wClst.Write(totPts)

                  For x = 0 To rList.Count - 1
                     pt3 = rList(x).v2
                     wClst.Write(_vList(pt3 - 1).x)
                     wClst.Write(_vList(pt3 - 1).y)
                  Next

                  'And close that ring.
                  wClst.Write(_dZero)
                  wClst.Write(_dZero)
                  wClst.Write(_dZero)
                  wClst.Write(_dZero)

               End If

            Next

         End If

         ' The boundary edges get back the types they had, so that a later export, this one
         ' included, does not take an old cluster ID for one of its own.
         For Each kv As KeyValuePair(Of clsHEdge, Integer) In edgeTypes
            kv.Key.edgeType = kv.Value
         Next

         If showProgress Then
            'Check for cancel
            If frmProg.cancelPressed Then
               tCommon.ET_WriteLogEntry("User interrupt", "wClusterPolygons", False)
               wClst.Close()
               Return 1000001
            Else
               frmProg.updateProgress("Creating Cluster Polygons - step 3 of 3", "", 3)
            End If
         End If

         For x = 0 To _tList.Count - 1
            'Find all of the triangles that haven't been already assigned to an island
            If _tList(x).inDA = 0 Then
               'Set it to the zero poly
               _tList(x).inDA = 0
            Else
               _tList(x).inDA = 1    'Set polygon value to 1 and not the poly ID
            End If
         Next

         If showProgress Then frmProg.Hide()
         wClst.Close()

         ' Returns the negated cluster count on success.
         Return 0 - ringCnt
      Catch ex As Exception
         tCommon.ET_WriteLogEntry("!" & ex.Message & tCommon.ET_GetVerString(), "wClusterPolygons", False)
         If wClst IsNot Nothing Then wClst.Close()
         Return 1000099
      End Try
   End Function

End Class
