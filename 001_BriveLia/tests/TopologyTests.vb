Imports System.IO
Imports BriveLia
Imports Xunit

Public Class TopologyTests

    <Fact>
    Public Sub SegmentsBecomeRingsWithHoles()
        ' A square of four segments with a dangle at one corner, and inside it a circle made of
        ' two arcs about (150,150) (type 1 points are arc centres).
        Dim segs As Double()(,) = {
            New Double(,) {{100, 100, 0}, {200, 100, 0}}, New Double(,) {{200, 100, 0}, {200, 200, 0}},
            New Double(,) {{200, 200, 0}, {100, 200, 0}}, New Double(,) {{100, 200, 0}, {100, 100, 0}},
            New Double(,) {{100, 100, 0}, {90, 80, 0}, {80, 85, 0}},
            New Double(,) {{150, 140, 0}, {150, 150, 1}, {150, 160, 0}, {150, 150, 1}, {150, 140, 0}}}
        Dim f As String = Path.Combine(NewFolder(), "segments.bin")
        Using w As New BinaryWriter(File.Open(f, FileMode.Create))
            For j As Integer = 0 To segs.Length - 1
                w.Write(j + 11) : w.Write(segs(j).GetUpperBound(0) + 1)
                For i As Integer = 0 To segs(j).GetUpperBound(0)
                    w.Write(segs(j)(i, 0)) : w.Write(segs(j)(i, 1)) : w.Write(CShort(segs(j)(i, 2)))
                Next
            Next
        End Using
        Dim fr As frmRun = Nothing
        Dim topo As New clsTopology()
        Assert.Equal(-6, topo.createTopology(f, fr))
        Assert.Equal(-1, topo.removeDangles(fr))
        Assert.Equal(-1, topo.constructPolygons(fr))
        Dim o As String = Path.Combine(NewFolder(), "polygons.bin")
        Assert.Equal(-1, topo.createPolygons(o, fr))
        Using r As New BinaryReader(File.OpenRead(o))
            Assert.Equal(2, r.ReadInt32())
        End Using
        ' Each record: rings ended by (0,0,-1) and one more (0,0,-1). The square is clockwise and
        ' holds the circle as a hole; the circle is its own polygon, its arcs read backwards.
        Dim recs As List(Of List(Of Double())) = ReadRecords(o, 4, True)
        Dim text As List(Of String) = recs.Select(Function(rec) String.Join(" ", rec.Select(Function(p) p(0) & "," & p(1) & "," & p(2)))).ToList()
        Assert.Equal("100,100,0 100,200,0 200,200,0 200,100,0 100,100,0 0,0,-1 150,140,0 150,150,1 150,160,0 150,150,1 150,140,0 0,0,-1 0,0,-1", text(0))
        Assert.Equal("150,140,0 150,150,2 150,160,0 150,150,2 150,140,0 0,0,-1 0,0,-1", text(1))
    End Sub

End Class
