Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class clsTin

    ' Readers of a stored TIN folder (Esri TIN layout, see tin-format.md): tdenv, tnxy/tnz, tnod/tedg,
    ' tmsk/tmsx and thul. The files hold big-endian values, so each value's bytes are reversed
    ' before BitConverter reads them, as New() does for _zNAN. Each reader returns False on a
    ' missing file or one whose size does not match the counts.

    ''' <summary>
    ''' tdenv.adf (72 bytes): node and triangle counts (offsets 0 and 4), checked against the
    ''' other files' sizes by the later readers. readVertices works out the z range and extent.
    ''' </summary>
    Private Function readEnv(ByVal tName As String) As Boolean
        Dim fName As String = Path.Combine(tName, "tdenv.adf")
        If Not File.Exists(fName) Then Return False
        Dim b() As Byte = File.ReadAllBytes(fName)
        If b.Length < 72 Then Return False
        Array.Reverse(b, 0, 4)
        Array.Reverse(b, 4, 4)
        _nodes = BitConverter.ToInt32(b, 0)
        _triangles = BitConverter.ToInt32(b, 4)
        ' Four super nodes, vertices 1-4, as everywhere in this class.
        _snodes = 4
        _dnodes = _nodes - _snodes
        Return _nodes > _snodes And _triangles > 0
    End Function

    ''' <summary>
    ''' tnxy.adf (x, y as doubles) and tnz.adf (z as single) into _vList in file order. The
    ''' extent and z range are taken from the data vertices (5 on).
    ''' </summary>
    Private Function readVertices(ByVal tName As String) As Boolean
        Dim xyName As String = Path.Combine(tName, "tnxy.adf")
        Dim zName As String = Path.Combine(tName, "tnz.adf")
        If Not File.Exists(xyName) Or Not File.Exists(zName) Then Return False
        Dim bXY() As Byte = File.ReadAllBytes(xyName)
        Dim bZ() As Byte = File.ReadAllBytes(zName)
        If bXY.Length <> 16 * _nodes Or bZ.Length <> 4 * _nodes Then Return False
        _vList = New List(Of clsVertex)(_nodes)
        For i As Integer = 0 To _nodes - 1
            Array.Reverse(bXY, 16 * i, 8)
            Array.Reverse(bXY, 16 * i + 8, 8)
            Array.Reverse(bZ, 4 * i, 4)
            Dim v As New clsVertex(BitConverter.ToDouble(bXY, 16 * i), BitConverter.ToDouble(bXY, 16 * i + 8), BitConverter.ToSingle(bZ, 4 * i))
            _vList.Add(v)
            If i = _snodes Then
                _xmin = v.x : _xmax = v.x : _ymin = v.y : _ymax = v.y : _zmin = v.z : _zmax = v.z
            ElseIf i > _snodes Then
                _xmin = Math.Min(_xmin, v.x) : _xmax = Math.Max(_xmax, v.x)
                _ymin = Math.Min(_ymin, v.y) : _ymax = Math.Max(_ymax, v.y)
                _zmin = Math.Min(_zmin, v.z) : _zmax = Math.Max(_zmax, v.z)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' tnod.adf (3 vertex numbers per clockwise triangle) and tedg.adf (per position, the
    ''' 1-based position of the same edge in the neighbouring triangle). Half-edge p ends at
    ''' tnod(p) and gets index p + 1; twins pair only where tedg points back, otherwise (the
    ''' outer frame edges) twinHE stays Nothing. Every vertex gets an incoming he.
    ''' </summary>
    Private Function readTriangles(ByVal tName As String) As Boolean
        Dim nodName As String = Path.Combine(tName, "tnod.adf")
        Dim edgName As String = Path.Combine(tName, "tedg.adf")
        If Not File.Exists(nodName) Or Not File.Exists(edgName) Then Return False
        Dim bNod() As Byte = File.ReadAllBytes(nodName)
        Dim bEdg() As Byte = File.ReadAllBytes(edgName)
        Dim nPos As Integer = 3 * _triangles
        If bNod.Length <> 4 * nPos Or bEdg.Length <> 4 * nPos Then Return False
        Dim tnod(nPos - 1) As Integer
        Dim tedg(nPos - 1) As Integer
        For p As Integer = 0 To nPos - 1
            Array.Reverse(bNod, 4 * p, 4)
            Array.Reverse(bEdg, 4 * p, 4)
            tnod(p) = BitConverter.ToInt32(bNod, 4 * p)
            tedg(p) = BitConverter.ToInt32(bEdg, 4 * p)
            If tnod(p) < 1 Or tnod(p) > _vList.Count Then Return False
        Next
        Dim h(nPos - 1) As clsHEdge
        _tList = New List(Of clsTriangle)(_triangles)
        For t As Integer = 0 To _triangles - 1
            Dim tri As New clsTriangle
            For i As Integer = 0 To 2
                ' The edge at position p starts at the previous point of its triangle.
                h(3 * t + i) = New clsHEdge(tnod(3 * t + (i + 2) Mod 3), tnod(3 * t + i))
                h(3 * t + i).triangle = tri
                h(3 * t + i).index = 3 * t + i + 1
            Next
            h(3 * t).nextHE = h(3 * t + 1)
            h(3 * t + 1).nextHE = h(3 * t + 2)
            h(3 * t + 2).nextHE = h(3 * t)
            tri.he = h(3 * t)
            _tList.Add(tri)
        Next
        For p As Integer = 0 To nPos - 1
            Dim q As Integer = tedg(p)
            If q >= 1 And q <= nPos Then
                If tedg(q - 1) = p + 1 Then h(p).twinHE = h(q - 1)
            End If
            _vList(tnod(p) - 1).he = h(p)
        Next
        _lastTriangle = _tList(0)
        Return True
    End Function

    ''' <summary>
    ''' tmsk.adf: a set bit (t mod 32) of word t \ 32 masks triangle t (inDA 0); clear bits give
    ''' inDA 1. The words are read big-endian, or little-endian where big-endian leaves a triangle
    ''' on a super node unmasked. tmsx.adf, the record index, is read when present.
    ''' </summary>
    Private Function readMask(ByVal tName As String) As Boolean
        Dim mskName As String = Path.Combine(tName, "tmsk.adf")
        If Not File.Exists(mskName) Then Return False
        Dim b() As Byte = File.ReadAllBytes(mskName)
        Dim sX As Integer = (_triangles + 31) \ 32
        If b.Length < 132 + 4 * sX Then Return False
        Dim le() As Byte = CType(b.Clone(), Byte())
        For i As Integer = 0 To b.Length - 4 Step 4
            Array.Reverse(b, i, 4)
        Next
        If BitConverter.ToInt32(b, 0) <> _tinmarker Then Return False
        _mskLength = BitConverter.ToInt32(b, 24)
        _mskRec1Num = BitConverter.ToInt32(b, 100)
        _mskRec1Len = BitConverter.ToInt32(b, 104)
        _mskRec1Val = BitConverter.ToInt32(b, 108)
        _mskRec2Num = BitConverter.ToInt32(b, 112)
        _mskRec2Len = BitConverter.ToInt32(b, 116)
        _mskLen = BitConverter.ToInt32(b, 120)
        _mskStartIndex = BitConverter.ToInt32(b, 124)
        _mskEndIndex = BitConverter.ToInt32(b, 128)
        Dim words() As Byte = b
        For t As Integer = 0 To _triangles - 1
            Dim he As clsHEdge = _tList(t).he
            If (he.v2 <= _snodes Or he.nextHE.v2 <= _snodes Or he.nextHE.nextHE.v2 <= _snodes) _
                And (BitConverter.ToInt32(b, 132 + 4 * (t \ 32)) >> (t Mod 32) And 1) = 0 Then
                words = le
                Exit For
            End If
        Next
        _dtriangles = 0
        For t As Integer = 0 To _triangles - 1
            If (BitConverter.ToInt32(words, 132 + 4 * (t \ 32)) >> (t Mod 32) And 1) = 1 Then
                _tList(t).inDA = 0
            Else
                _tList(t).inDA = 1
                _dtriangles = _dtriangles + 1
            End If
        Next
        Dim msxName As String = Path.Combine(tName, "tmsx.adf")
        If File.Exists(msxName) Then
            Dim x() As Byte = File.ReadAllBytes(msxName)
            If x.Length < 116 Then Return False
            For i As Integer = 0 To 112 Step 4
                Array.Reverse(x, i, 4)
            Next
            _msxLength = BitConverter.ToInt32(x, 24)
            _msxRec1Pos = BitConverter.ToInt32(x, 100)
            _msxRec1Len = BitConverter.ToInt32(x, 104)
            _msxRec2Pos = BitConverter.ToInt32(x, 108)
            _msxRec2Len = BitConverter.ToInt32(x, 112)
        End If
        Return True
    End Function

    ''' <summary>
    ''' thul.adf: the super node numbers, -1, then the data-area hull in walk order (further
    ''' rings after another separator) into _hList; _chull is the number of values.
    ''' </summary>
    Private Function readHull(ByVal tName As String) As Boolean
        Dim hulName As String = Path.Combine(tName, "thul.adf")
        If Not File.Exists(hulName) Then Return False
        Dim b() As Byte = File.ReadAllBytes(hulName)
        If b.Length = 0 Or b.Length Mod 4 <> 0 Then Return False
        _hList = New List(Of Integer)(b.Length \ 4)
        For i As Integer = 0 To b.Length - 4 Step 4
            Array.Reverse(b, i, 4)
            _hList.Add(BitConverter.ToInt32(b, i))
        Next
        _chull = _hList.Count
        Return True
    End Function

End Class
