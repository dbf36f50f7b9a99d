Imports System.IO
Imports BriveLia
Imports Xunit

''' <summary>
''' One test per public clsTin job: each builds a TIN from a small input file, runs the job and
''' checks the file it writes.
''' </summary>
Public Class TinJobsTests

    Private fr As frmRun = Nothing
    Private Const FrameZ As Single = Single.MinValue

    Private Shared Function Out() As String
        Return Path.Combine(NewFolder(), "out.bin")
    End Function

    ''' <summary>True when some written triangle has both points as corners, i.e. a-b is an edge.</summary>
    Private Shared Function HasEdge(ByVal tris As List(Of Double(,)), ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double) As Boolean
        Return tris.Any(Function(t) Enumerable.Range(0, 3).Any(Function(i) t(i, 0) = ax And t(i, 1) = ay) And
                                    Enumerable.Range(0, 3).Any(Function(i) t(i, 0) = bx And t(i, 1) = by))
    End Function

    ''' <summary>Checks each feature segment is a TIN edge with edgeType code on both halves.</summary>
    Private Shared Sub AssertBreakline(ByVal t As clsTin, ByVal code As Integer, ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double)
        Dim found As Integer = 0
        For Each tri As clsTriangle In t.tList
            Dim h As clsHEdge = tri.he
            For i As Integer = 1 To 3
                Dim s As clsVertex = t.vList(h.nextHE.nextHE.v2 - 1), e As clsVertex = t.vList(h.v2 - 1)
                If (s.x = ax And s.y = ay And e.x = bx And e.y = by) Or (s.x = bx And s.y = by And e.x = ax And e.y = ay) Then
                    Assert.Equal(code, h.edgeType)
                    found += 1
                End If
                h = h.nextHE
            Next
        Next
        Assert.Equal(2, found)
    End Sub

    Private Shared ReadOnly Box As Double(,) = {{100, 100, 0}, {200, 100, 0}, {200, 200, 0}, {100, 200, 0}, {0, 0, 0}}
    ' Single points: a feature of one point inserts it and no segment.
    Private Shared ReadOnly BoxPoints As Double(,) = {{100, 100, 0}, {0, 0, 0}, {200, 100, 0}, {0, 0, 0}, {200, 200, 0}, {0, 0, 0}, {100, 200, 0}, {0, 0, 0}}
    Private Shared ReadOnly Inner As Double(,) = {{150, 115, 0}, {0, 0, 0}, {150, 185, 0}, {0, 0, 0}, {150, 150, 0}, {0, 0, 0}}
    ' Ring 110..190 with a hole 140..160; each ring ends with an invalid (0, 0) point.
    Private Shared ReadOnly Annulus As Double(,) = {{110, 110, 1}, {190, 110, 1}, {190, 190, 1}, {110, 190, 1}, {0, 0, 0},
                                                    {140, 140, 1}, {140, 160, 1}, {160, 160, 1}, {160, 140, 1}, {0, 0, 0}}

    <Fact>
    Public Sub CreateNPointsWritesDelaunayDataTriangles()
        ' Corners of a square, five inner points and a repeat of (130,120) within dTol.
        Dim pts As Double(,) = {{100, 100, 1}, {200, 100, 2}, {200, 200, 3}, {100, 200, 4}, {130, 120, 5},
                                {170, 125, 6}, {155, 160, 7}, {120, 175, 8}, {180, 180, 9}, {130.0001, 120, 5}}
        Dim t As New clsTin()
        Assert.Equal(-1, t.createNPoints(PointFile(pts), 0.001, fr))
        Dim f As String = Out()
        Assert.Equal(-12, t.wTriangles(f, fr))
        Dim tris As List(Of Double(,)) = ReadTriangles(f)
        Assert.Equal(12, tris.Count)
        Dim total As Double = 0
        For Each tr As Double(,) In tris
            ' Corners are input points with their z, never frame vertices; clockwise.
            For i As Integer = 0 To 2
                Dim c As Integer = i
                Assert.Contains(Enumerable.Range(0, 9), Function(k) pts(k, 0) = tr(c, 0) And pts(k, 1) = tr(c, 1) And pts(k, 2) = tr(c, 2))
            Next
            Dim a As Double = ((tr(1, 0) - tr(0, 0)) * (tr(2, 1) - tr(0, 1)) - (tr(2, 0) - tr(0, 0)) * (tr(1, 1) - tr(0, 1))) / 2
            Assert.True(a < 0)
            total -= a
            ' Delaunay: no input point inside the circumcircle (in-circle determinant, clockwise).
            For k As Integer = 0 To 8
                Dim m(2, 2) As Double
                For i As Integer = 0 To 2
                    m(i, 0) = tr(i, 0) - pts(k, 0) : m(i, 1) = tr(i, 1) - pts(k, 1) : m(i, 2) = m(i, 0) ^ 2 + m(i, 1) ^ 2
                Next
                Assert.True(m(0, 0) * (m(1, 1) * m(2, 2) - m(2, 1) * m(1, 2)) - m(0, 1) * (m(1, 0) * m(2, 2) - m(2, 0) * m(1, 2)) +
                            m(0, 2) * (m(1, 0) * m(2, 1) - m(2, 0) * m(1, 1)) >= 0)
            Next
        Next
        Assert.Equal(10000, total, 6)
    End Sub

    <Fact>
    Public Sub CreateNBLinesKeepsHardAndSoftBreaklines()
        ' A long line with points 1 unit off it on both sides: Delaunay alone would not keep it.
        Dim line As Double(,) = {{110, 150, 1}, {190, 150, 1}, {0, 0, 0}}
        Dim above As Double(,) = {{130, 155, 2}, {150, 151, 2}, {170, 155, 2}, {0, 0, 0}}
        Dim below As Double(,) = {{130, 145, 3}, {150, 149, 3}, {170, 145, 3}, {0, 0, 0}}
        For Each kind As String In {"hard", "soft"}
            Dim t As New clsTin()
            Assert.Equal(-16, t.createNBLines(FeatureFile(line, above, below), 0.001, "", kind, fr))
            Assert.Equal(-1, t.finiliseN8())
            Dim code As Integer = If(kind = "hard", 2, 1)
            AssertBreakline(t, code, 110, 150, 190, 150)
            AssertBreakline(t, code, 130, 155, 150, 151)
            AssertBreakline(t, code, 150, 149, 170, 145)
            Dim f As String = Out()
            Assert.Equal(-8, t.wTriangles(f, fr))
            Dim tris As List(Of Double(,)) = ReadTriangles(f)
            Assert.True(HasEdge(tris, 110, 150, 190, 150))
            Assert.DoesNotContain(tris, Function(tr) tr(0, 2) = FrameZ Or tr(1, 2) = FrameZ Or tr(2, 2) = FrameZ)
        Next
    End Sub

    <Fact>
    Public Sub CreateNBPolysKeepsRingsAndFrameOut()
        Dim t As New clsTin()
        Assert.Equal(-1, t.createNBPolys(FeatureFile(Box, Annulus), 0.001, "Both", "hard", fr))
        AssertBreakline(t, 2, 100, 100, 200, 100)
        AssertBreakline(t, 2, 190, 110, 190, 190)
        AssertBreakline(t, 2, 140, 160, 160, 160)
        Dim f As String = Out()
        Assert.Equal(-18, t.wTriangles(f, fr))
        Dim tris As List(Of Double(,)) = ReadTriangles(f)
        Assert.True(HasEdge(tris, 110, 110, 190, 110))
        ' The corner points 5-8 (no height) stay outside the data area.
        Assert.DoesNotContain(tris, Function(tr) tr(0, 2) = FrameZ Or tr(1, 2) = FrameZ Or tr(2, 2) = FrameZ)
    End Sub

    <Fact>
    Public Sub WConcaveHullFollowsTheNotch()
        ' An L of points 10 apart: the convex hull's long edge across the notch is peeled.
        Dim pl As New List(Of Double())
        For x As Integer = 0 To 4
            For y As Integer = 0 To 4
                If x <= 1 Or y <= 1 Then pl.Add(New Double() {100 + 10 * x, 100 + 10 * y, 1})
            Next
        Next
        Dim pts(pl.Count - 1, 2) As Double
        For i As Integer = 0 To pl.Count - 1
            pts(i, 0) = pl(i)(0) : pts(i, 1) = pl(i)(1) : pts(i, 2) = 1
        Next
        Dim t As New clsTin()
        t.createNPoints(PointFile(pts), 0.001, fr)
        Dim f As String = Out()
        Assert.Equal(-1, t.wConcaveHull(12, f, fr))
        Dim recs As List(Of List(Of Double())) = ReadRecords(f)
        Assert.Single(recs)
        Dim ring As List(Of Double()) = Rings(recs(0))(0)
        Assert.Equal(recs(0).Count - 2, ring.Count)
        Assert.Equal(700, Math.Abs(Area(ring)), 6)
    End Sub

    <Fact>
    Public Sub WClusterPolygonsWritesEachClusterAndKeepsOnlyItsTriangles()
        ' Two groups of points 10 apart, far from each other: a 4 x 3 and a 3 x 3 sheared grid.
        Dim pl As New List(Of Double())
        For x As Integer = 0 To 3
            For y As Integer = 0 To 2
                pl.Add(New Double() {110 + x * 10 + y, 110 + y * 10})
            Next
        Next
        For x As Integer = 0 To 2
            For y As Integer = 0 To 2
                pl.Add(New Double() {200 + x * 10 + y, 200 + y * 10 + x})
            Next
        Next
        Dim pts(pl.Count - 1, 2) As Double
        For i As Integer = 0 To pl.Count - 1
            pts(i, 0) = pl(i)(0) : pts(i, 1) = pl(i)(1) : pts(i, 2) = 1
        Next
        For Each removeHoles As Boolean In {False, True}
            Dim t As New clsTin()
            t.createNPoints(PointFile(pts), 0.001, fr)
            Dim f As String = Out()
            Assert.Equal(-2, t.wClusterPolygons(20, f, removeHoles, fr))
            Dim areas As List(Of Double) = ReadRecords(f).Select(Function(r) Math.Abs(Area(Rings(r).Single()))).OrderBy(Function(a) a).ToList()
            Assert.Equal(New Double() {396, 600}, areas)
            ' Afterwards only the clustered triangles are in the data area: 12 + 8.
            Assert.Equal(-20, t.wTriangles(Out(), fr))
        Next
    End Sub

    <Fact>
    Public Sub WClusterPolygonsRunAgainWritesWhatAFreshTinGives()
        Dim pts As Double(,) = {{168, 140, 1}, {147, 149, 1}, {161, 139, 1}, {168, 138, 1},
                                {192, 163, 1}, {182, 133, 1}, {158, 164, 1}, {179, 154, 1}}
        Dim fresh As New clsTin(), t As New clsTin()
        fresh.createNPoints(PointFile(pts), 0.001, fr)
        t.createNPoints(PointFile(pts), 0.001, fr)
        Dim f As String = Out(), g As String = Out()
        Assert.Equal(-1, fresh.wClusterPolygons(16, f, False, fr))
        ' An export with a longer distance first: one cluster of all eight points.
        Assert.Equal(-1, t.wClusterPolygons(29, Out(), False, fr))
        Assert.Equal(-1, t.wClusterPolygons(16, g, False, fr))
        Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(g))
    End Sub

    <Fact>
    Public Sub WThiessenPolygonsTileTheBufferedExtent()
        Dim pts As Double(,) = {{100, 100, 1}, {150, 102, 1}, {200, 100, 1}, {103, 150, 1}, {148, 147, 1},
                                {197, 152, 1}, {100, 200, 1}, {152, 198, 1}, {200, 200, 1}}
        Dim t As New clsTin()
        t.createNPoints(PointFile(pts), 0.001, fr)
        Dim f As String = Out()
        Assert.Equal(-9, t.wThiessenPolygons(f, 10, fr))
        Dim recs As List(Of List(Of Double())) = ReadRecords(f)
        Assert.Equal(9, recs.Count)
        Dim total As Double = 0
        For i As Integer = 0 To 8
            ' Site first, then the cell; every corner is nearer its own site than any other.
            Assert.Equal(pts(i, 0), recs(i)(0)(0))
            Dim cell As List(Of Double()) = recs(i).Skip(1).ToList()
            For Each c As Double() In cell
                Assert.InRange(c(0), 89.999999, 210.000001)
                Assert.InRange(c(1), 89.999999, 210.000001)
                Dim own As Double = (c(0) - pts(i, 0)) ^ 2 + (c(1) - pts(i, 1)) ^ 2
                For k As Integer = 0 To 8
                    Assert.True((c(0) - pts(k, 0)) ^ 2 + (c(1) - pts(k, 1)) ^ 2 >= own - 0.000001)
                Next
            Next
            total += Math.Abs(Area(cell))
        Next
        Assert.Equal(120 * 120, total, 6)
    End Sub

    <Fact>
    Public Sub WCenterLinesInAndOutFollowHardBoundedAreas()
        ' A T-shaped channel (hard edges on the inside) gives three lines from its junction.
        Dim tee As Double(,) = {{110, 140, 1}, {130, 140, 1}, {150, 140, 1}, {170, 140, 1}, {190, 140, 1}, {190, 160, 1},
                                {170, 160, 1}, {160, 160, 1}, {160, 175, 1}, {160, 190, 1}, {140, 190, 1}, {140, 175, 1},
                                {140, 160, 1}, {130, 160, 1}, {110, 160, 1}, {0, 0, 0}}
        Dim t As New clsTin()
        t.createNBPolys(FeatureFile(tee), 0.001, "In", "hard", fr)
        Dim f As String = Out()
        Assert.Equal(-3, t.wCenterLinesIn(f, 1, 100, fr))
        Dim ends As New List(Of String)
        For Each r As List(Of Double()) In ReadRecords(f)
            Assert.Equal(New Double() {150, 150, 0}, r(0))
            ends.Add(r(r.Count - 2)(0) & "," & r(r.Count - 2)(1))
        Next
        Assert.Equal(New String() {"110,150", "150,190", "190,150"}, ends.OrderBy(Function(s) s).ToArray())

        ' A straight channel with hard edges on the outside, among the four box points: lines run
        ' along the middle of the strips between it and the box (y = 120 and y = 180), never
        ' inside it.
        Dim channel As Double(,) = {{110, 140, 1}, {130, 140, 1}, {150, 140, 1}, {170, 140, 1}, {190, 140, 1},
                                    {190, 160, 1}, {170, 160, 1}, {150, 160, 1}, {130, 160, 1}, {110, 160, 1}, {0, 0, 0}}
        t = New clsTin()
        t.createNBPolys(FeatureFile(channel, BoxPoints), 0.001, "Out", "hard", fr)
        Dim n As Integer = t.wCenterlinesOut(f, 1, 100, fr)
        Dim lines As List(Of List(Of Double())) = ReadRecords(f)
        Assert.Equal(-lines.Count, n)
        Assert.Contains(lines, Function(r) r.Take(r.Count - 1).All(Function(p) p(1) = 120))
        Assert.Contains(lines, Function(r) r.Take(r.Count - 1).All(Function(p) p(1) = 180))
        Assert.DoesNotContain(lines, Function(r) r.Take(r.Count - 1).Any(Function(p) p(0) > 110 And p(0) < 190 And p(1) > 140 And p(1) < 160))
    End Sub

    <Fact>
    Public Sub WCenterlinesOutRunsWhereItsFillReachesTheFrame()
        ' Two long channels as hard breaklines typed In: 200 x 20 along x and 30 x 200 along y,
        ' points every 20; the last row stays the invalid (0, 0) point that ends each ring.
        Dim alongX(22, 2) As Double, alongY(22, 2) As Double
        For i As Integer = 0 To 10
            alongX(i, 0) = 100 + 20 * i : alongX(i, 1) = 100 : alongX(21 - i, 0) = 100 + 20 * i : alongX(21 - i, 1) = 120
            alongY(i, 0) = 350 : alongY(i, 1) = 200 + 20 * i : alongY(21 - i, 0) = 380 : alongY(21 - i, 1) = 200 + 20 * i
        Next
        Dim t As New clsTin()
        t.createNBPolys(FeatureFile(alongX, alongY), 0.001, "In", "hard", fr)
        Dim f As String = Out()
        Dim n As Integer = t.wCenterlinesOut(f, 5, 50, fr)
        Dim lines As List(Of List(Of Double())) = ReadRecords(f)
        Assert.Equal(-2, n)
        Assert.Equal(-lines.Count, n)
        Assert.All(lines, Sub(r) Assert.All(r.Take(r.Count - 1), Sub(p) Assert.True(
            (p(0) >= 100 And p(0) <= 300 And p(1) >= 100 And p(1) <= 120) Or (p(0) >= 350 And p(0) <= 380 And p(1) >= 200 And p(1) <= 400))))
    End Sub

    <Fact>
    Public Sub WAggregatePolygonsMergesTheTrianglesOfAPolygon()
        Dim t As New clsTin()
        t.createNBPolys(FeatureFile(Box, Inner), 0.001, "In", "hard", fr)
        Dim f As String = Out()
        Assert.Equal(-1, t.wAggregatePolygons(f, 45, fr))
        Dim ring As List(Of Double()) = Rings(ReadRecords(f).Single()).Single()
        Assert.Equal(4, ring.Count)
        Assert.Equal(10000, Math.Abs(Area(ring)), 6)
    End Sub

    <Fact>
    Public Sub WAggregatePolygonsUntagsTheNotchesItGivesBack()
        ' A square with cut corners and narrow notches, four up from the bottom and four down
        ' from the top; the last row of the ring stays the invalid (0, 0) point.
        Dim pl As New List(Of Double()) From {New Double() {105, 100}}
        For k As Integer = 0 To 3
            pl.AddRange({New Double() {110 + 22 * k, 100}, New Double() {112.5 + 22 * k, 140}, New Double() {115 + 22 * k, 100}})
        Next
        pl.AddRange({New Double() {195, 100}, New Double() {200, 105}, New Double() {200, 195}, New Double() {195, 200}})
        For k As Integer = 3 To 0 Step -1
            pl.AddRange({New Double() {115 + 22 * k, 200}, New Double() {112.5 + 22 * k, 160}, New Double() {110 + 22 * k, 200}})
        Next
        pl.AddRange({New Double() {105, 200}, New Double() {100, 195}, New Double() {100, 105}})
        Dim comb(pl.Count, 2) As Double
        For i As Integer = 0 To pl.Count - 1
            comb(i, 0) = pl(i)(0) : comb(i, 1) = pl(i)(1) : comb(i, 2) = 1
        Next
        Dim t As New clsTin()
        t.createNBPolys(FeatureFile(comb), 0.001, "In", "hard", fr)
        Assert.Equal(-1, t.wAggregatePolygons(Out(), 45, fr))
        ' A notch triangle the polygon does not take goes back with its edges as they were: only
        ' the polygon's own edges keep a tag on one half alone.
        For Each tri As clsTriangle In t.tList
            Dim h As clsHEdge = tri.he
            For i As Integer = 1 To 3
                If h.twinHE IsNot Nothing AndAlso h.edgeType <> h.twinHE.edgeType Then
                    Dim s As clsVertex = t.vList(h.twinHE.v2 - 1), e As clsVertex = t.vList(h.v2 - 1)
                    Assert.Contains(Enumerable.Range(0, pl.Count), Function(k) {s, e}.All(Function(v) (v.x = pl(k)(0) And v.y = pl(k)(1)) Or
                        (v.x = pl((k + 1) Mod pl.Count)(0) And v.y = pl((k + 1) Mod pl.Count)(1))))
                End If
                h = h.nextHE
            Next
        Next
    End Sub

    <Fact>
    Public Sub WBuildPolygonsAndWPolygonGapsFindRegionsAndHoles()
        ' Hard edges on both sides: three regions, the outer two with a hole each.
        Dim t As New clsTin()
        t.createNBPolys(FeatureFile(Box, Annulus), 0.001, "Both", "hard", fr)
        Dim f As String = Out()
        Assert.Equal(-3, t.wBuildPolygons(f, fr))
        Dim polys As Double()() = ReadRecords(f).Select(Function(r) Rings(r).Select(Function(g) Math.Abs(Area(g))).ToArray()).ToArray()
        Assert.Equal(New Double()() {New Double() {10000, 6400}, New Double() {6400, 400}, New Double() {400}}, polys)

        ' Hard edges on the outside only: the hole of the ring is a gap nobody's inside covers.
        t = New clsTin()
        t.createNBPolys(FeatureFile(Box, Annulus), 0.001, "Out", "hard", fr)
        Assert.Equal(-1, t.wPolygonGaps(f, fr))
        Dim gap As List(Of Double()) = Rings(ReadRecords(f, 4).Single()).Single()
        Assert.Equal(400, Math.Abs(Area(gap)), 6)
        Assert.All(gap, Sub(p) Assert.True((p(0) = 140 Or p(0) = 160) And (p(1) = 140 Or p(1) = 160)))
    End Sub

    <Fact>
    Public Sub ProgressFormRunsAJobAndItsCancelStopsOne()
        Dim t As New clsTin()
        t.createNPoints(PointFile(New Double(,) {{100, 100, 1}, {200, 100, 1}, {150, 180, 1}}), 0.001, fr)
        Dim form As New frmRun()
        Assert.Equal(-1, t.wTriangles(Out(), form))
        Assert.False(form.cancelPressed)
        form.Show()
        form.Controls.OfType(Of System.Windows.Forms.Button)().Single().PerformClick()
        Assert.Equal(1000001, t.wTriangles(Out(), form))
        Assert.True(form.cancelPressed)
    End Sub

    <Fact>
    Public Sub CancelledJobsCloseTheirFiles()
        ' Cancel is pressed before the jobs, so each stops at its first check with its file open.
        Dim t As New clsTin()
        t.createNBPolys(FeatureFile(Box, Annulus), 0.001, "Both", "hard", fr)
        Dim form As New frmRun()
        form.Show()
        form.Controls.OfType(Of System.Windows.Forms.Button)().Single().PerformClick()
        For Each job As Func(Of String, Integer) In New Func(Of String, Integer)() {
                Function(o) t.wTriangles(o, form), Function(o) t.wClusterPolygons(20, o, False, form),
                Function(o) t.wCenterlinesOut(o, 1, 100, form), Function(o) t.wAggregatePolygons(o, 45, form),
                Function(o) t.wBuildPolygons(o, form)}
            Dim f As String = Out()
            Assert.Equal(1000001, job(f))
            File.Open(f, FileMode.Open).Close()
        Next
    End Sub

    <Fact>
    Public Sub FailedJobsCloseTheirFiles()
        Dim t As New clsTin()
        t.createNPoints(PointFile(New Double(,) {{100, 100, 1}, {200, 100, 1}, {150, 180, 1}}), 0.001, fr)
        ' A distance longer than the frame's sides lets a cluster reach the frame's open edges.
        Dim f As String = Out()
        Assert.Equal(1000099, t.wClusterPolygons(1000000, f, False, fr))
        File.Open(f, FileMode.Open).Close()
        ' On a released TIN these jobs fail once their file is open.
        t.releaseTIN()
        For Each job As Func(Of String, Integer) In New Func(Of String, Integer)() {
                Function(o) t.wTriangles(o, fr), Function(o) t.wAggregatePolygons(o, 45, fr), Function(o) t.wBuildPolygons(o, fr)}
            f = Out()
            Assert.Equal(1000099, job(f))
            File.Open(f, FileMode.Open).Close()
        Next
    End Sub

    <Fact>
    Public Sub MissingInputAndReleaseTin()
        Dim missing As String = Path.Combine(NewFolder(), "none.bin")
        Dim t As New clsTin()
        Assert.Equal(1000098, t.createNPoints(missing, 0.001, fr))
        Assert.Equal(1000098, t.createNBLines(missing, 0.001, "", "hard", fr))
        Assert.Equal(1000098, t.createNBPolys(missing, 0.001, "In", "hard", fr))
        Assert.Equal(1000098, New clsTopology().createTopology(missing, fr))
        t.createNPoints(PointFile(New Double(,) {{100, 100, 1}, {200, 100, 1}, {150, 180, 1}}), 0.001, fr)
        Assert.True(t.releaseTIN())
        Assert.Null(t.vList)
        Assert.Null(t.tList)
    End Sub

End Class
