' Builds and loads a triangulated surface held as vertices, triangles and linked half-edges. A
' build reads a binary file whose first two records (Double x, Double y, Single z) give the lower
' and upper corners of the data. An initialise routine lays a large frame of two triangles around
' those corners, a process routine inserts the rest of the file, and a finalise routine numbers
' the half-edges, marks the data-area triangles, sizes the mask fields and walks the data-area
' boundary into _hList. Loading runs five read steps in a fixed order, with an optional frmRun
' showing progress. Results are Integer codes: -1 for success, 1000098 for a missing file or a
' failed insertion, and 1000099 for a logged exception.
Option Strict Off
Option Explicit On

Imports System.Math


Partial Public Class clsTin

    ' Core Tin object properties
    '
    Protected _nodes As Integer
    Protected _triangles As Integer
    ''' <summary>
    ''' Set by the finalise routines to the full length of _hList, so it counts the five head
    ''' entries as well as the hull vertices.
    ''' </summary>
    Protected _chull As Integer
    Protected _dnodes As Integer
    Protected _dtriangles As Integer
    ''' <summary>
    ''' Number of frame vertices (set to 4) that _dnodes leaves out of the vertex count.
    ''' </summary>
    Protected _snodes As Integer
    Protected _zmin As Single
    Protected _zmax As Single
    Protected _xmin As Double
    Protected _xmax As Double
    Protected _ymin As Double
    Protected _ymax As Double
    Protected _version As Integer
    '
    Protected _vList As List(Of clsVertex)
    Protected _tList As List(Of clsTriangle)
    ''' <summary>
    ''' Holds four leading numbers, a -1, and then the 1-based vertex numbers of the data-area
    ''' boundary in walk order; vertex number k is _vList(k - 1).
    ''' </summary>
    Protected _hList As List(Of Integer)
    ''' <summary>
    ''' Set by processPoints when a point lands on an existing vertex, to one of that vertex's
    ''' triangles.
    ''' </summary>
    Protected _lastTriangle As clsTriangle
    '
    Protected _tinmarker As Integer
    '
    Protected _msxLength As Integer
    ''' <summary>
    ''' The _msx and _msk sizes are derived from the triangle count in finiliseN and finiliseN8.
    ''' </summary>
    Protected _msxRec1Pos As Integer
    Protected _msxRec1Len As Integer
    Protected _msxRec2Pos As Integer
    Protected _msxRec2Len As Integer
    '
    Protected _mskLength As Integer
    Protected _mskRec1Num As Integer
    Protected _mskRec1Len As Integer
    Protected _mskRec1Val As Integer
    Protected _mskRec2Num As Integer
    Protected _mskRec2Len As Integer
    Protected _mskLen As Integer
    Protected _mskStartIndex As Integer
    Protected _mskEndIndex As Integer

    ''' <summary>
    ''' The z value given to the four frame vertices and to the four corner points of an N8 surface;
    ''' its bytes are set in New.
    ''' </summary>
    Protected _zNAN As Single

    Protected _dZero As Double = 0.0
    Protected _sZero As Single = 0.0
    '

    Protected _samples As Integer = 0
    Protected _sampleFactor As Integer = 11


    ''' <summary>
    ''' Default tolerance, which processPoints replaces with the caller's dTol before it inserts any
    ''' point.
    ''' </summary>
    Protected _epsilon As Double = 0.00001

    ' Other locally used variables
    '
    Protected _pi As Double = 4.0 * System.Math.Atan(1.0)
    Protected _initNum As Integer = 8

    ''' <summary>
    ''' Creates the empty vertex, triangle and hull lists and sets the marker and version fields;
    ''' every build and load path adds to these lists, so they must exist first.
    ''' </summary>
    Public Sub New()

        Dim nanBytes(3) As Byte

        _vList = New List(Of clsVertex)
        _tList = New List(Of clsTriangle)
        _hList = New List(Of Integer)

        _tinmarker = &H270A
        _version = 70001

        nanBytes(0) = &HFF
        nanBytes(1) = &H7F
        nanBytes(2) = &HFF
        nanBytes(3) = &HFF
        ' The four bytes are reversed before BitConverter.ToSingle reads them, so the Single takes
        ' the listed bytes in the opposite order.
        Array.Reverse(nanBytes)

        _zNAN = BitConverter.ToSingle(nanBytes, 0)


    End Sub


    ''' <summary>
    ''' Loads a stored surface by name through the same read steps as readTin, optionally driving a
    ''' progress form. The step results are not checked, and an exception is logged rather than
    ''' rethrown, so the caller gets an object even if loading stopped partway; readTin is the
    ''' variant that reports success.
    ''' </summary>
    Public Sub New(ByVal tName As String, ByRef frmProg As frmRun)
        ' Me.New must run first so that the lists exist before the read steps fill them.
        Me.New()

        Dim updFrmProg As Boolean = False
        Try


            ' Trap for user passing Null instead of a valid handle to a form
            If Not frmProg Is Nothing Then
                updFrmProg = True
            End If


            If updFrmProg Then
                frmProg.initStep("Loading TIN - step 1 of 4", "Processing", 1, 4, 1)
                frmProg.Show()
                ' DoEvents lets the form paint before the first read takes the UI thread.
                Application.DoEvents()
            End If

            readEnv(tName)


            If updFrmProg Then
                ' A pressed cancel is logged here, and loading goes on to the next step.
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "readTIN", False)
                End If
                frmProg.updateProgress("Loading TIN - step 2 of 4", "", 2)
            End If

            readVertices(tName)


            If updFrmProg Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "readTIN", False)
                End If
                frmProg.updateProgress("Loading TIN - step 3 of 4", "", 3)
            End If

            readTriangles(tName)

            If updFrmProg Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "readTIN", False)
                End If
                frmProg.updateProgress("Loading TIN - step 4 of 4", "", 4)
            End If

            Dim mskCheck As Boolean = readMask(tName)

            ' readHull runs without a progress update of its own, so step 4 on the form covers
            ' both readMask and readHull.
            readHull(tName)

            If updFrmProg Then
                frmProg.Hide()
            End If


        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "readTIN", False)
        End Try

    End Sub

    Public Property nodes() As Integer
        Get
            Return _nodes
        End Get
        Set(ByVal Value As Integer)
            _nodes = Value
        End Set
    End Property

    Public Property triangles() As Integer
        Get
            Return _triangles
        End Get
        Set(ByVal value As Integer)
            _triangles = value
        End Set
    End Property


    Public Property dnodes() As Integer
        Get
            Return _dnodes
        End Get
        Set(ByVal Value As Integer)
            _dnodes = Value
        End Set
    End Property

    Public Property dtriangles() As Integer
        Get
            Return _dtriangles
        End Get
        Set(ByVal value As Integer)
            _dtriangles = value
        End Set
    End Property

    Public Property version() As Integer
        Get
            Return _version
        End Get
        Set(ByVal value As Integer)
            _version = value
        End Set
    End Property

    Public Property vList() As List(Of clsVertex)
        Get
            Return _vList
        End Get
        Set(ByVal value As List(Of clsVertex))
            _vList = value
        End Set
    End Property

    Public Property tList() As List(Of clsTriangle)
        Get
            Return _tList
        End Get
        Set(ByVal value As List(Of clsTriangle))
            _tList = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the lower and upper corner records and stores their x/y extent. Each record's z is
    ''' read only to move the stream on by 20 bytes. It then builds a two-triangle frame far larger
    ''' than that extent, leaving the stream at the first data record. Returns -1, or 1000099 after
    ''' logging an exception.
    ''' </summary>
    Private Function initialiseTin(ByRef binReader As System.IO.BinaryReader) As Integer

        Dim xmin As Double
        Dim ymin As Double
        Dim ztmp As Single

        Dim xmax As Double
        Dim ymax As Double

        Dim xlen As Double
        Dim ylen As Double
        Dim maxLen As Double

        Dim centreX As Double
        Dim centreY As Double

        Dim t0 As clsTriangle
        Dim h0 As clsHEdge
        Dim h1 As clsHEdge
        Dim h2 As clsHEdge

        Dim t1 As clsTriangle
        Dim h3 As clsHEdge
        Dim h4 As clsHEdge
        Dim h5 As clsHEdge

        Try

            xmin = binReader.ReadDouble
            ymin = binReader.ReadDouble
            ztmp = binReader.ReadSingle

            _xmin = xmin
            _ymin = ymin

            xmax = binReader.ReadDouble
            ymax = binReader.ReadDouble
            ztmp = binReader.ReadSingle

            _xmax = xmax
            _ymax = ymax

            xlen = _xmax - _xmin
            ylen = _ymax - _ymin
            maxLen = Math.Max(xlen, ylen)

            ' The frame reaches 2000 times the larger extent beyond the box. If both extents are
            ' zero, maxLen is zero and the four frame vertices coincide.
            maxLen = maxLen * 2000


            centreX = (_xmin + _xmax) / 2.0
            centreY = (_ymin + _ymax) / 2.0


            ' Vertices 1 to 4 are the left, top, right and bottom of the frame. For example, x
            ' 0..10 and y 0..4 give maxLen 20000 and the vertices (-20000, 2), (5, 20004), (20010,
            ' 2) and (5, -20000).
            _vList.Add(New clsVertex(_xmin - maxLen, centreY, _zNAN))
            _vList.Add(New clsVertex(centreX, _ymax + maxLen, _zNAN))
            _vList.Add(New clsVertex(_xmax + maxLen, centreY, _zNAN))
            _vList.Add(New clsVertex(centreX, _ymin - maxLen, _zNAN))


            ' Create two triangles
            '
            t0 = New clsTriangle
            t1 = New clsTriangle

            ' Create the firdst 3 half edges associated with t0
            h0 = New clsHEdge(3, 1)
            h1 = New clsHEdge(1, 2)
            h2 = New clsHEdge(2, 3)
            ' Connect these to make the chain
            h0.triangle = t0
            h1.triangle = t0
            h2.triangle = t0
            ' Hook up the nextHE references
            h0.nextHE = h1
            h1.nextHE = h2
            h2.nextHE = h0

            ' Do likewise for the second triangle
            h3 = New clsHEdge(4, 1)
            h4 = New clsHEdge(1, 3)
            h5 = New clsHEdge(3, 4)
            h3.triangle = t1
            h4.triangle = t1
            h5.triangle = t1
            h3.nextHE = h4
            h4.nextHE = h5
            h5.nextHE = h3

            ' Now connect the common edge between t0 and t1
            ' (in terms of the original surface the common edge joins
            ' midPnt to vertex1
            '
            h0.twinHE = h4
            h4.twinHE = h0

            ' Remember to hook up at least one of the associated points to h
            _vList(0).he = h3
            _vList(1).he = h1
            _vList(2).he = h2
            _vList(3).he = h5

            ' Each triangle's he starts its three-edge nextHE cycle, which the finalise routines
            ' use to number and classify the triangle.
            t0.he = h1
            t1.he = h3
            _tList.Add(t0)
            _tList.Add(t1)

            ' The four numbers and the -1 form the fixed head of _hList; the finalise routines
            ' clear the list and rebuild this same head before they append hull vertices.
            _hList.Add(3)
            _hList.Add(4)
            _hList.Add(1)
            _hList.Add(2)


            _hList.Add(-1)

            initialiseTin = -1

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "initialiseN", False)
            initialiseTin = 1000099
        End Try

    End Function

    ''' <summary>
    ''' Builds the same frame as initialiseTin and then inserts four corner points, so the surface
    ''' starts with eight vertices; the polyline and polygon builds use this before finiliseN8.
    ''' </summary>
    Private Function initialiseN8(ByRef binReader As System.IO.BinaryReader) As Integer

        Dim xmin As Double
        Dim ymin As Double
        Dim ztmp As Single

        Dim xmax As Double
        Dim ymax As Double

        Dim xlen As Double
        Dim ylen As Double
        Dim maxLen As Double

        Dim centreX As Double
        Dim centreY As Double

        Dim tPnt As clsVertex
        Dim t0 As clsTriangle
        Dim h0 As clsHEdge
        Dim h1 As clsHEdge
        Dim h2 As clsHEdge

        Dim t1 As clsTriangle
        Dim h3 As clsHEdge
        Dim h4 As clsHEdge
        Dim h5 As clsHEdge

        Try

            xmin = binReader.ReadDouble
            ymin = binReader.ReadDouble
            ztmp = binReader.ReadSingle

            _xmin = xmin
            _ymin = ymin

            xmax = binReader.ReadDouble
            ymax = binReader.ReadDouble
            ztmp = binReader.ReadSingle

            _xmax = xmax
            _ymax = ymax

            xlen = _xmax - _xmin
            ylen = _ymax - _ymin
            maxLen = Math.Max(xlen, ylen)

            maxLen = maxLen * 2000


            centreX = (_xmin + _xmax) / 2.0
            centreY = (_ymin + _ymax) / 2.0


            _vList.Add(New clsVertex(_xmin - maxLen, centreY, _zNAN))
            _vList.Add(New clsVertex(centreX, _ymax + maxLen, _zNAN))
            _vList.Add(New clsVertex(_xmax + maxLen, centreY, _zNAN))
            _vList.Add(New clsVertex(centreX, _ymin - maxLen, _zNAN))


            ' Create two triangles
            '
            t0 = New clsTriangle
            t1 = New clsTriangle

            ' Create the firdst 3 half edges associated with t0
            h0 = New clsHEdge(3, 1)
            h1 = New clsHEdge(1, 2)
            h2 = New clsHEdge(2, 3)
            ' Connect these to make the chain
            h0.triangle = t0
            h1.triangle = t0
            h2.triangle = t0
            ' Hook up the nextHE references
            h0.nextHE = h1
            h1.nextHE = h2
            h2.nextHE = h0

            ' Do likewise for the second triangle
            h3 = New clsHEdge(4, 1)
            h4 = New clsHEdge(1, 3)
            h5 = New clsHEdge(3, 4)
            h3.triangle = t1
            h4.triangle = t1
            h5.triangle = t1
            h3.nextHE = h4
            h4.nextHE = h5
            h5.nextHE = h3

            ' Now connect the common edge between t0 and t1
            ' (in terms of the original surface the common edge joins
            ' midPnt to vertex1
            '
            h0.twinHE = h4
            h4.twinHE = h0

            ' Remember to hook up at least one of the associated points to h
            _vList(0).he = h3
            _vList(1).he = h1
            _vList(2).he = h2
            _vList(3).he = h5

            t0.he = h1
            t1.he = h3
            _tList.Add(t0)
            _tList.Add(t1)

            _hList.Add(3)
            _hList.Add(4)
            _hList.Add(1)
            _hList.Add(2)


            _hList.Add(-1)


            tPnt = Nothing

            ' modify min and max from n to 8 node surface
            xlen = 0.1 * xlen
            ylen = 0.1 * ylen

            ' insertPoint's result is discarded; finiliseN8's test for vertex numbers below 9
            ' expects these points to become vertices 5 to 8.
            tPnt = insertPoint(_xmin - xlen, _ymin - ylen, _zNAN)
            tPnt = insertPoint(_xmin - xlen, _ymax + ylen, _zNAN)
            tPnt = insertPoint(_xmax + xlen, _ymax + ylen, _zNAN)
            tPnt = insertPoint(_xmax + xlen, _ymin - ylen, _zNAN)


            initialiseN8 = -1

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "initialiseN8", False)
            initialiseN8 = 1000099
        End Try

    End Function
    ''' <summary>
    ''' Finishes a point-built surface: it numbers the half-edges, splits the triangles into
    ''' frame-touching and data-area ones, derives the mask sizes and walks the data-area boundary
    ''' into _hList. Returns -1, or 1000099 after logging an exception.
    ''' </summary>
    Public Function finiliseN() As Integer

        Dim hStart As Integer
        Dim hVert As Integer
        Dim hVert0 As Integer
        Dim tcount As Integer
        Dim vcomp As Boolean
        Dim iedge As Integer

        ' Needed to find boundary edges
        Dim tmpPnt As clsVertex
        Dim tmpHEdge As clsHEdge
        Dim tmpHEdge1 As clsHEdge


        Dim itv As Integer

        Dim sX As Integer
        Dim sY As Integer
        Dim lastDA As Integer

        Try

            For itv = 0 To _tList.Count - 1

                ' The triangle index is stored in the he nextHE chain
                _tList(itv).he.index = itv * 3 + 1
                _tList(itv).he.nextHE.index = itv * 3 + 2
                _tList(itv).he.nextHE.nextHE.index = itv * 3 + 3

            Next

            ' Set up variables and calculate offset values
            _nodes = _vList.Count
            _triangles = _tList.Count
            ' Only the four frame vertices count as non-data here, so _dnodes is the number of
            ' vertices added after the frame.
            _snodes = 4
            _dnodes = _nodes - _snodes
            _dtriangles = 0
            lastDA = 0
            For itv = 0 To _tList.Count - 1
                ' Along the cycle, the three v2 values are the triangle's three corners, and any
                ' corner numbered 1 to 4 sets inDA to 0. lastDA ends as the highest index of such
                ' a triangle, or 0 if there is none.
                If _tList(itv).he.v2 < 5 Or _tList(itv).he.nextHE.v2 < 5 Or _tList(itv).he.nextHE.nextHE.v2 < 5 Then
                    _tList(itv).inDA = 0
                    lastDA = itv
                Else
                    _tList(itv).inDA = 1
                    _dtriangles = _dtriangles + 1
                End If
            Next

            ' sX is the triangle count divided by 32, rounded up; for example, 70 triangles give 2
            ' with remainder 6, so sX is 3.
            sX = _tList.Count \ 32
            If _tList.Count Mod 32 > 0 Then
                sX = sX + 1
            End If

            ' With sX = 3 the values are _msxRec2Len 12, _mskRec1Val 6, _mskRec2Len 12, _mskLen 3
            ' and _mskLength 72, and _mskEndIndex is one past lastDA.
            _msxRec1Pos = 50
            _msxRec1Len = 2
            _msxRec2Pos = 56
            _msxRec2Len = (sX + 3) * 2
            _msxLength = 58

            _mskRec1Num = 1
            _mskRec1Len = 2
            _mskRec1Val = sX + 3

            _mskRec2Num = 2
            _mskRec2Len = _mskRec1Val * 2
            _mskLen = sX
            _mskStartIndex = 0
            _mskEndIndex = lastDA + 1

            _mskLength = 66 + sX * 2

            ' Clearing drops any hull from an earlier run, so the head is rebuilt before the new
            ' walk appends to it.
            _hList.Clear()

            _hList.Add(3)
            _hList.Add(4)
            _hList.Add(1)
            _hList.Add(2)

            _hList.Add(-1)

            ' We assume that vertex 1 in the input data is one apex of the surface
            '
            tmpPnt = _vList(1)

            ' Now work around the edge - anticlockwise direction
            '
            tmpHEdge1 = tmpPnt.he

            ' Each twinHE.nextHE.nextHE step moves to another half-edge around the same vertex,
            ' until one has no twin and so lies on the outer frame.
            Do While Not tmpHEdge1.twinHE Is Nothing

                tmpHEdge1 = tmpHEdge1.twinHE.nextHE.nextHE

            Loop


            ' The next half-edge leaves vertex 2 within the triangle on that frame edge; its v2,
            ' that triangle's third corner, is where the boundary walk starts and ends.
            hStart = tmpHEdge1.nextHE.v2


            hVert0 = hStart
            _hList.Add(hVert0)

            vcomp = False


            ' Got first vertex - ready to locate other hull vertices
            '
            tmpPnt = _vList(hVert0 - 1)

            ' get an adjacent edge
            '
            tmpHEdge1 = tmpPnt.he.twinHE

            Do While Not (vcomp)
                Do While Not (tmpHEdge1.triangle.inDA > 0 And tmpHEdge1.twinHE.triangle.inDA = 0)
                    tmpHEdge1 = tmpHEdge1.twinHE.nextHE
                Loop

                ' The edge's v2 is the next boundary vertex, and stepping to its twin lets the
                ' next turn search around that vertex. The walk stops on returning to hStart,
                ' which was added once before the loop, so it is not listed twice.
                hVert = tmpHEdge1.v2
                If hVert = hStart Then
                    vcomp = True
                Else
                    _hList.Add(hVert)
                    tmpHEdge1 = tmpHEdge1.twinHE
                End If
            Loop

            ' For example, a 6-vertex boundary gives _chull = 5 + 6 = 11.
            _chull = _hList.Count

            finiliseN = -1

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "finiliseN", False)
            finiliseN = 1000099
        End Try

    End Function


    ''' <summary>
    ''' Does the same work as finiliseN for a surface built by initialiseN8. Vertex numbers 1 to 8
    ''' (the frame and the corner points) count as non-data, and the walk's start is moved off the
    ''' corner point it first reaches. Returns -1, or 1000099 after logging an exception.
    ''' </summary>
    Public Function finiliseN8() As Integer

        Dim hStart As Integer
        Dim hVert As Integer
        Dim hVert0 As Integer
        Dim tcount As Integer
        Dim vcomp As Boolean
        Dim iedge As Integer

        ' Needed to find boundary edges
        Dim tmpPnt As clsVertex
        Dim tmpHEdge As clsHEdge
        Dim tmpHEdge1 As clsHEdge


        Dim itv As Integer

        Dim sX As Integer
        Dim sY As Integer
        Dim lastDA As Integer

        Try

            For itv = 0 To _tList.Count - 1

                ' The triangle index is stored in the he nextHE chain
                _tList(itv).he.index = itv * 3 + 1
                _tList(itv).he.nextHE.index = itv * 3 + 2
                _tList(itv).he.nextHE.nextHE.index = itv * 3 + 3

            Next

            ' Set up variables and calculate offset values
            _nodes = _vList.Count
            _triangles = _tList.Count
            ' _snodes stays 4 here, so _dnodes counts the corner points 5 to 8 together with the
            ' vertices inserted later.
            _snodes = 4
            _dnodes = _nodes - _snodes
            _dtriangles = 0
            lastDA = 0
            For itv = 0 To _tList.Count - 1
                ' A triangle with any corner numbered below 9, whether a frame vertex or a corner
                ' point, gets inDA 0.
                If _tList(itv).he.v2 < 9 Or _tList(itv).he.nextHE.v2 < 9 Or _tList(itv).he.nextHE.nextHE.v2 < 9 Then
                    _tList(itv).inDA = 0
                    lastDA = itv
                Else
                    _tList(itv).inDA = 1
                    _dtriangles = _dtriangles + 1
                End If
            Next

            sX = _tList.Count \ 32
            If _tList.Count Mod 32 > 0 Then
                sX = sX + 1
            End If

            _msxRec1Pos = 50
            _msxRec1Len = 2
            _msxRec2Pos = 56
            _msxRec2Len = (sX + 3) * 2
            _msxLength = 58

            _mskRec1Num = 1
            _mskRec1Len = 2
            _mskRec1Val = sX + 3

            _mskRec2Num = 2
            _mskRec2Len = _mskRec1Val * 2
            _mskLen = sX
            _mskStartIndex = 0
            _mskEndIndex = lastDA + 1

            _mskLength = 66 + sX * 2

            _hList.Clear()

            _hList.Add(3)
            _hList.Add(4)
            _hList.Add(1)
            _hList.Add(2)

            _hList.Add(-1)

            ' We assume that vertex 1 in the input data is one apex of the surface
            '
            tmpPnt = _vList(1)

            ' Now work around the edge - anticlockwise direction
            '
            tmpHEdge1 = tmpPnt.he

            Do While Not tmpHEdge1.twinHE Is Nothing

                tmpHEdge1 = tmpHEdge1.twinHE.nextHE.nextHE

            Loop


            hStart = tmpHEdge1.nextHE.v2

            ' That vertex is one of the corner points 5-8, which touches no data-area triangle;
            ' the walk starts instead at a data vertex joined to it.
            tmpHEdge1 = _vList(hStart - 1).he
            ' The turn stops at the first half-edge whose next half-edge leads to a vertex
            ' numbered 9 or more.
            Do While tmpHEdge1.nextHE.v2 < 9
                tmpHEdge1 = tmpHEdge1.twinHE.nextHE.nextHE
            Loop
            hStart = tmpHEdge1.nextHE.v2

            hVert0 = hStart
            _hList.Add(hVert0)

            vcomp = False


            ' Got first vertex - ready to locate other hull vertices
            '
            tmpPnt = _vList(hVert0 - 1)

            ' get an adjacent edge
            '
            tmpHEdge1 = tmpPnt.he.twinHE

            Do While Not (vcomp)
                Do While Not (tmpHEdge1.triangle.inDA > 0 And tmpHEdge1.twinHE.triangle.inDA = 0)
                    tmpHEdge1 = tmpHEdge1.twinHE.nextHE
                Loop

                hVert = tmpHEdge1.v2
                If hVert = hStart Then
                    vcomp = True
                Else
                    _hList.Add(hVert)
                    tmpHEdge1 = tmpHEdge1.twinHE
                End If
            Loop

            _chull = _hList.Count

            finiliseN8 = -1

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "finiliseN", False)
            finiliseN8 = 1000099
        End Try


    End Function

    ''' <summary>
    ''' Unlinks each triangle's he and each vertex's he, then sets all three lists to Nothing,
    ''' returning False only if an exception occurs. Afterwards vList and tList return Nothing, and
    ''' the frame builders, finalise routines and processPoints all index these lists.
    ''' </summary>
    Public Function releaseTIN() As Boolean

        Dim i As Integer
        Dim j As Integer

        Try
            For i = 0 To _tList.Count - 1
                ' Only the he of each triangle is unlinked; the other two half-edges in its cycle
                ' are not touched.
                _tList(i).he.nextHE = Nothing
                _tList(i).he.twinHE = Nothing
                _tList(i).he.triangle = Nothing
                _tList(i).he = Nothing
            Next
            For j = 0 To _vList.Count - 1
                _vList(j).he = Nothing

            Next
            _tList = Nothing
            _vList = Nothing
            _hList = Nothing
            releaseTIN = True
        Catch ex As Exception
            releaseTIN = False
        End Try

    End Function

    ''' <summary>
    ''' Loads a stored surface through readEnv, readVertices, readTriangles, readMask and readHull,
    ''' in that order. It returns False at the first step that reports failure or on a logged
    ''' exception; otherwise it returns readHull's result.
    ''' </summary>
    Public Function readTin(ByVal tName As String, ByRef frmProg As frmRun) As Boolean


        Dim checkOK As Boolean
        Dim updFrmProg As Boolean = False
        Try


            ' Trap for user passing Null instead of a valid handle to a form
            If Not frmProg Is Nothing Then
                updFrmProg = True
            End If


            If updFrmProg Then
                frmProg.initStep("Loading TIN - step 1 of 4", "Processing", 1, 4, 1)
                frmProg.Show()
                Application.DoEvents()
            End If

            checkOK = readEnv(tName)

            If checkOK = False Then Return checkOK

            If updFrmProg Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "readTIN", False)
                End If
                frmProg.updateProgress("Loading TIN - step 2 of 4", "", 2)
            End If

            checkOK = readVertices(tName)

            If checkOK = False Then Return checkOK

            If updFrmProg Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "readTIN", False)
                End If
                frmProg.updateProgress("Loading TIN - step 3 of 4", "", 3)
            End If

            checkOK = readTriangles(tName)

            If checkOK = False Then Return checkOK

            If updFrmProg Then
                If frmProg.cancelPressed Then
                    ET_WriteLogEntry("User interrupt", "readTIN", False)
                End If
                frmProg.updateProgress("Loading TIN - step 4 of 4", "", 4)
            End If

            checkOK = readMask(tName)

            If checkOK = False Then Return checkOK

            ' readHull's result is returned unchanged after the form is hidden.
            checkOK = readHull(tName)

            If updFrmProg Then
                frmProg.Hide()
            End If

            Return checkOK

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "readTIN", False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a surface from a point file of 20-byte records (Double x, Double y, Single z):
    ''' initialiseTin reads the first two as corners, processPoints inserts the rest, and finiliseN
    ''' finishes the surface. Returns -1, 1000098 for a missing file or failed insertion, 1000001 on
    ''' cancel, 1000099 after an exception, or a status from locatePoint.
    ''' </summary>
    Public Function createNPoints(ByVal pntFileName As String, ByVal dTol As Double, ByRef frmProg As frmRun) As Integer

        Dim fsInput As System.IO.FileStream
        Dim fStatus As Integer

        Dim fRef As System.IO.FileInfo
        Dim tnumPoints As Integer

        Dim vertBinReader As System.IO.BinaryReader

        Try

            If System.IO.File.Exists(pntFileName) Then

                fRef = My.Computer.FileSystem.GetFileInfo(pntFileName)
                Dim tsize As Long = fRef.Length

                ' The record count uses integer division, so trailing bytes are ignored; for
                ' example, a 2010-byte file gives 100 records, of which 98 are points after the
                ' two corner records.
                tnumPoints = tsize \ 20
                fsInput = New System.IO.FileStream(pntFileName, IO.FileMode.Open, IO.FileAccess.Read)
                vertBinReader = New System.IO.BinaryReader(fsInput)

                fStatus = initialiseTin(vertBinReader)

                If fStatus = -1 Then
                    fStatus = processPoints(vertBinReader, dTol, tnumPoints - 2, frmProg)
                End If

                vertBinReader.Close()
                fsInput.Close()

                ' finiliseN runs only when both initialiseTin and processPoints returned -1.
                If fStatus = -1 Then
                    fStatus = finiliseN()

                End If
                createNPoints = fStatus
            Else
                createNPoints = 1000098
            End If

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "createNPoints", False)
            createNPoints = 1000099
        End Try

    End Function
    ''' <summary>
    ''' Lays the eight-vertex start with initialiseN8 from the corner records, then passes the rest
    ''' of the file and its byte size to processPolylines. The status from processPolylines is
    ''' returned directly; 1000098 means a missing file and 1000099 a logged exception.
    ''' </summary>
    Public Function createNBLines(ByVal dataFileName As String, ByVal dTol As Double, _
                                    ByVal edgeSide As String, ByVal breakType As String, ByRef frmProg As frmRun) As Integer
        Dim fsInput As System.IO.FileStream
        Dim fStatus As Integer

        Dim vertBinReader As System.IO.BinaryReader

        Dim fRef As System.IO.FileInfo
        Dim tFileSize As Long
        Try
            If System.IO.File.Exists(dataFileName) Then

                fRef = My.Computer.FileSystem.GetFileInfo(dataFileName)
                tFileSize = fRef.Length


                fsInput = New System.IO.FileStream(dataFileName, IO.FileMode.Open, IO.FileAccess.Read)
                vertBinReader = New System.IO.BinaryReader(fsInput)

                fStatus = initialiseN8(vertBinReader)

                If fStatus = -1 Then
                    fStatus = processPolylines(vertBinReader, tFileSize, dTol, edgeSide, breakType, frmProg)

                End If

                vertBinReader.Close()
                fsInput.Close()
                createNBLines = fStatus
            Else
                createNBLines = 1000098
            End If

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "createNBLines", False)
            createNBLines = 1000099
        End Try


    End Function
    ''' <summary>
    ''' Starts the same way as createNBLines, but the rest of the file goes to processPolygons, and
    ''' finiliseN8 then finishes the surface.
    ''' </summary>
    Public Function createNBPolys(ByVal dataFileName As String, ByVal dTol As Double, _
                                    ByVal edgeSide As String, ByVal breakType As String, ByRef frmProg As frmRun) As Integer

        Dim fsInput As System.IO.FileStream
        Dim fStatus As Integer

        Dim vertBinReader As System.IO.BinaryReader

        Dim fRef As System.IO.FileInfo
        Dim tFileSize As Long
        Try
            If System.IO.File.Exists(dataFileName) Then

                fRef = My.Computer.FileSystem.GetFileInfo(dataFileName)
                tFileSize = fRef.Length


                fsInput = New System.IO.FileStream(dataFileName, IO.FileMode.Open, IO.FileAccess.Read)
                vertBinReader = New System.IO.BinaryReader(fsInput)

                fStatus = initialiseN8(vertBinReader)

                If fStatus = -1 Then
                    fStatus = processPolygons(vertBinReader, tFileSize, dTol, edgeSide, breakType, frmProg)

                End If


                vertBinReader.Close()
                fsInput.Close()

                ' Any negative status, not only -1, leads on to finiliseN8.
                If fStatus < 0 Then
                    fStatus = finiliseN8()

                End If
                createNBPolys = fStatus
            Else
                createNBPolys = 1000098
            End If

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "createNBPolys", False)
            createNBPolys = 1000099
        End Try
    End Function


    ''' <summary>
    ''' Reads pntNum points of 20 bytes each from the stream's current position. It locates each
    ''' point in the mesh, acts on what the point lands on, widens _zmin and _zmax, and updates the
    ''' progress form. Returns -1 when all points are done, 1000001 on cancel, 1000098 for a failed
    ''' insertion, 1000099 on an exception, or an Integer from locatePoint.
    ''' </summary>
    Private Function processPoints(ByRef binReader As System.IO.BinaryReader, ByVal dTol As Double, ByVal pntNum As Integer, ByRef frmProg As frmRun) As Integer

        Dim pnt As clsPoint = Nothing
        Dim i As Integer
        Dim xVert As Double
        Dim yVert As Double
        Dim zVert As Single

        Dim pbSteps As Integer
        Dim tmpSteps As Integer
        Dim progDone As Integer
        Dim cancelProc As Boolean = False
        Dim updFrmProg As Boolean = False
        Dim checkOK As Boolean
        Try

            _epsilon = dTol

            ' Trap for user passing Null instead of a valid handle to a form
            If Not frmProg Is Nothing Then
                updFrmProg = True
            End If


            If updFrmProg Then
                ' getProgressParam fills pbSteps and tmpSteps, and tmpSteps is then used as the
                ' percentage step between form updates.
                tCommon.getProgressParam(100, pbSteps, tmpSteps)

                frmProg.initStep("Building Topology", "0% processed", 0, pbSteps, tmpSteps)
                frmProg.Show()
                Application.DoEvents()
            End If

            Dim pntCount As Integer = 0
            Dim insertRes As Integer
            For i = 1 To pntNum

                If updFrmProg Then
                    ' For example, with tmpSteps 5, pntNum 200 and 23 points done, insertRes is
                    ' 11. If progDone is 5, the gap of 6 reaches 5, so progDone becomes (11 \ 5) *
                    ' 5 = 10. Cancel is checked only at these updates.
                    insertRes = (pntCount * 100) \ pntNum
                    If insertRes - progDone >= tmpSteps Then
                        If frmProg.cancelPressed Then
                            ET_WriteLogEntry("User interrupt", "processPoints", False)
                            processPoints = 1000001
                            Exit Function
                        End If

                        progDone = (insertRes \ tmpSteps) * tmpSteps
                        frmProg.updateProgress("", progDone.ToString & "%" & " processed", progDone)
                    End If
                End If

                xVert = binReader.ReadDouble
                yVert = binReader.ReadDouble
                zVert = binReader.ReadSingle

                ' Set the z min and max for the surface
                If i = 1 Then
                    If _vList.Count = 4 Then
                        _zmin = zVert
                        _zmax = zVert
                    Else
                        _zmin = Min(_zmin, zVert)
                        _zmax = Max(_zmax, zVert)
                    End If
                Else
                    _zmin = Min(_zmin, zVert)
                    _zmax = Max(_zmax, zVert)

                End If

                ' The point is located before it is created, and the runtime type of the returned
                ' Object selects the action below.
                Dim res As Object = locatePoint(xVert, yVert)

                ' create a new point
                '
                pnt = New clsPoint(xVert, yVert, zVert)

                ' Hunt for where the triangle falls on the mesh
                '
                Dim t As clsTriangle = Nothing ' Points to the triangle in which the new point falls
                Dim h As clsHEdge = Nothing ' Points to the half edge on which the new point falls
                Dim v As clsVertex = Nothing ' Points to the vertex on which the new point falls

                If TypeOf res Is clsTriangle Then
                    ' Get reference to triangle in which the point falls
                    '
                    t = res
                    If Not t Is Nothing Then
                        ' Add the vertex to the triangulation
                        '
                        checkOK = insertVertex(pnt, t)

                        If checkOK = False Then
                            processPoints = 1000098
                            Exit Function
                        End If
                    End If

                ElseIf TypeOf res Is clsHEdge Then
                    ' Get reference to the half edge on which the point falls
                    '
                    h = res

                    If Not h Is Nothing Then
                        ' Add the vertex to the triangulation
                        '
                        checkOK = insertEdgeVertex(pnt, h)

                        If checkOK = False Then
                            processPoints = 1000098
                            Exit Function
                        End If
                    End If

                ElseIf TypeOf res Is clsVertex Then
                    ' Get reference to the vertex if point falls on top of an existing vertex
                    '
                    v = res
                    ' A point on an existing vertex is not inserted; one of that vertex's
                    ' triangles is recorded in _lastTriangle, and the point still counts toward
                    ' progress.
                    _lastTriangle = v.he.triangle
                ElseIf TypeOf res Is Integer Then
                    processPoints = CInt(res)
                    Exit Function
                End If

                ' pntCount is used only for the progress percentage.
                pntCount = pntCount + 1

            Next

            If updFrmProg Then
                frmProg.Hide()
            End If

            processPoints = -1

        Catch ex As Exception
            ET_WriteLogEntry("!" & ex.Message & ET_GetVerString(), "processPoints", False)
            processPoints = 1000099
        End Try

    End Function


End Class
