Imports System.IO

' The jobs call Application.DoEvents, and Mono's Windows Forms are not safe from several threads
' at once: the tests run one at a time, as the jobs do in a program.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes the small input files of the tests (layouts of gaps/brivelia.md section 3) and reads
''' back the count-prefixed outputs of the w* functions.
''' </summary>
Public Module TinFiles

    Public Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "bltest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Point file: extent records (xmin, ymin), (xmax, ymax), then x, y, z per point.</summary>
    Public Function PointFile(ByVal pts As Double(,)) As String
        Dim f As String = Path.Combine(NewFolder(), "points.bin")
        Using w As New BinaryWriter(File.Open(f, FileMode.Create))
            WriteExtent(w, pts)
            For i As Integer = 0 To pts.GetUpperBound(0)
                w.Write(pts(i, 0)) : w.Write(pts(i, 1)) : w.Write(CSng(pts(i, 2)))
            Next
        End Using
        Return f
    End Function

    ''' <summary>Polyline/polygon file: extent, then per feature Int32 number, Int32 count, points.</summary>
    Public Function FeatureFile(ByVal ParamArray features As Double()(,)) As String
        Dim f As String = Path.Combine(NewFolder(), "features.bin")
        Dim all As New List(Of Double())
        For Each ft As Double(,) In features
            For i As Integer = 0 To ft.GetUpperBound(0)
                If ft(i, 0) <> 0 Then all.Add(New Double() {ft(i, 0), ft(i, 1), ft(i, 2)})
            Next
        Next
        Dim ext(all.Count - 1, 2) As Double
        For i As Integer = 0 To all.Count - 1
            ext(i, 0) = all(i)(0) : ext(i, 1) = all(i)(1)
        Next
        Using w As New BinaryWriter(File.Open(f, FileMode.Create))
            WriteExtent(w, ext)
            For j As Integer = 0 To features.Length - 1
                w.Write(j + 1) : w.Write(features(j).GetUpperBound(0) + 1)
                For i As Integer = 0 To features(j).GetUpperBound(0)
                    w.Write(features(j)(i, 0)) : w.Write(features(j)(i, 1)) : w.Write(CSng(features(j)(i, 2)))
                Next
            Next
        End Using
        Return f
    End Function

    Private Sub WriteExtent(ByVal w As BinaryWriter, ByVal pts As Double(,))
        Dim xmin As Double = Double.MaxValue, ymin As Double = Double.MaxValue
        Dim xmax As Double = Double.MinValue, ymax As Double = Double.MinValue
        For i As Integer = 0 To pts.GetUpperBound(0)
            xmin = Math.Min(xmin, pts(i, 0)) : xmax = Math.Max(xmax, pts(i, 0))
            ymin = Math.Min(ymin, pts(i, 1)) : ymax = Math.Max(ymax, pts(i, 1))
        Next
        w.Write(xmin) : w.Write(ymin) : w.Write(0.0F)
        w.Write(xmax) : w.Write(ymax) : w.Write(0.0F)
    End Sub

    ''' <summary>wTriangles output: 40-byte header, then 3 x (x, y, z) per triangle.</summary>
    Public Function ReadTriangles(ByVal f As String) As List(Of Double(,))
        Dim res As New List(Of Double(,))
        Using r As New BinaryReader(File.OpenRead(f))
            r.ReadBytes(40)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim t(2, 2) As Double
                For i As Integer = 0 To 2
                    t(i, 0) = r.ReadDouble() : t(i, 1) = r.ReadDouble() : t(i, 2) = r.ReadSingle()
                Next
                res.Add(t)
            End While
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Records of Int32 n then n (x, y) pairs, after headerBytes; with typed = True each pair is
    ''' followed by an Int16 type (clsTopology output).
    ''' </summary>
    Public Function ReadRecords(ByVal f As String, Optional ByVal headerBytes As Integer = 0, Optional ByVal typed As Boolean = False) As List(Of List(Of Double()))
        Dim res As New List(Of List(Of Double()))
        Using r As New BinaryReader(File.OpenRead(f))
            r.ReadBytes(headerBytes)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim n As Integer = r.ReadInt32()
                Dim rec As New List(Of Double())
                For i As Integer = 1 To n
                    rec.Add(New Double() {r.ReadDouble(), r.ReadDouble(), If(typed, r.ReadInt16(), 0)})
                Next
                res.Add(rec)
            End While
        End Using
        Return res
    End Function

    ''' <summary>Splits a polygon record at its (0, 0) pairs into rings.</summary>
    Public Function Rings(ByVal rec As List(Of Double())) As List(Of List(Of Double()))
        Dim res As New List(Of List(Of Double()))
        Dim cur As New List(Of Double())
        For Each p As Double() In rec
            If p(0) = 0 And p(1) = 0 Then
                If cur.Count > 0 Then res.Add(cur)
                cur = New List(Of Double())
            Else
                cur.Add(p)
            End If
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    ''' <summary>Signed area (shoelace): positive anticlockwise.</summary>
    Public Function Area(ByVal ring As List(Of Double())) As Double
        Dim a As Double = 0
        For i As Integer = 0 To ring.Count - 1
            Dim p As Double() = ring(i), q As Double() = ring((i + 1) Mod ring.Count)
            a += p(0) * q(1) - q(0) * p(1)
        Next
        Return a / 2
    End Function

End Module
