' Writes one polygon per triangulation vertex, from index 4 onward, by walking the half-edges
' around the vertex and collecting the center of each triangle it touches. Any center outside the
' data bounds widened by dBuffer is marked and makes the polygon go through clipPolygon against a
' four-value box. Each record goes to a single BinaryWriter as an Integer count followed by the
' site and its corners as x,y pairs. An optional progress form is checked for cancellation as
' polygons are written. The result is minus the polygon count on success, 1000001 on cancel and
' 1000099 on an exception.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class clsTin

    ' output Thiessen polygon file in binary format
    Public Function wThiessenPolygons(ByVal outFileName As String, ByVal dBuffer As Double, ByRef frmProg As frmRun) As Integer
        Dim e, center As clsTriangle
        Dim curHE As clsHEdge = Nothing
        Dim twinHE As clsHEdge = Nothing
        Dim startHE As clsHEdge
        Dim site As clsVertex = Nothing

        Dim vList As List(Of clsPoint)
        Dim pL As clsPoint
        Dim poly As clsPoint = Nothing
        Dim clipBox As List(Of Double) = New List(Of Double)
        Dim clipNeeded As Boolean
        Dim iVertex As Integer
        Dim writer As System.IO.BinaryWriter
        Dim indPoly As Integer
        Dim bFrmProg As Boolean
        Dim frmStep, frmNumSteps As Integer

        vList = New List(Of clsPoint)
        ' The file is opened before the Try, so an open failure reaches the caller instead of
        ' returning 1000099. FileMode.Create replaces any existing file.
        writer = New System.IO.BinaryWriter(System.IO.File.Open(outFileName, System.IO.FileMode.Create))
        indPoly = 0
        bFrmProg = False
        Try

            Dim xMin, xMax, yMin, yMax, xCenter, yCenter As Double

            If (Not frmProg Is Nothing) Then
                bFrmProg = True
            End If
            If (bFrmProg) Then
                getProgressParam(_dnodes, frmStep, frmNumSteps)
                frmProg.initStep("Creating Polygons", "", 0, frmStep, frmNumSteps)
                frmProg.Show()
                Application.DoEvents()
            End If

            ' clip the polygons to the bounds plus the buffer
            xMin = _xmin - dBuffer
            xMax = _xmax + dBuffer
            yMin = _ymin - dBuffer
            yMax = _ymax + dBuffer

            ' The box is stored as left, top, right, bottom. For bounds 0..100 on both axes and a
            ' buffer of 10, it holds -10, 110, 110, -10.
            clipBox.Add(xMin)
            clipBox.Add(yMax)
            clipBox.Add(xMax)
            clipBox.Add(yMin)

            ' The first four vertex entries are skipped, so no polygon is written for them.
            For iVertex = 4 To _vList.Count - 1
                If (bFrmProg) Then
                    ' Cancellation is checked only when indPoly is a multiple of frmNumSteps,
                    ' including the first polygon at indPoly 0.
                    If (indPoly Mod frmNumSteps) = 0 Then
                        If (frmProg.cancelPressed) Then
                            ET_WriteLogEntry("User interrupt", "wThiessenPolygons", False)
                            writer.Close()
                            wThiessenPolygons = 1000001
                            GoTo cleanup
                        End If
                        frmProg.updateProgress("", "", indPoly)
                    End If
                End If

                site = _vList.Item(iVertex)
                vList.Clear()
                clipNeeded = False
                poly = Nothing
                startHE = site.he
                curHE = startHE
                center = curHE.triangle
                center.getCenter(_vList, xCenter, yCenter)
                ' The comparisons are strict, so a center lying exactly on the box edge counts as
                ' outside and forces clipping. The third coordinate marks each corner: 0 for
                ' inside and -1 for outside.
                If (xCenter > xMin And xCenter < xMax And yCenter > yMin And yCenter < yMax) Then
                    poly = New clsPoint(xCenter, yCenter, 0)
                    vList.Add(poly)
                Else
                    poly = New clsPoint(xCenter, yCenter, -1)
                    vList.Add(poly)
                    clipNeeded = True
                End If
                ' Twin then next twice steps to the next triangle around site; the loop ends on
                ' returning to the start half-edge, so each triangle center becomes one polygon
                ' corner.
                twinHE = curHE.twinHE.nextHE.nextHE
                ' "Is" compares references, so the walk stops only when it comes back to the very
                ' same half-edge object it started from.
                While (twinHE Is curHE = False)
                    e = twinHE.triangle
                    e.getCenter(_vList, xCenter, yCenter)
                    If (xCenter > xMin And xCenter < xMax And yCenter > yMin And yCenter < yMax) Then
                        poly = New clsPoint(xCenter, yCenter, 0)
                        vList.Add(poly)
                    Else
                        poly = New clsPoint(xCenter, yCenter, -1)
                        vList.Add(poly)
                        clipNeeded = True
                    End If

                    twinHE = twinHE.twinHE.nextHE.nextHE
                End While
                If (clipNeeded) Then
                    ' The clipped corners are what get written, because the record is built from
                    ' vList after this call.
                    clipPolygon(vList, clipBox)
                End If

                ' output the polys to the files
                Dim npolyLen As Integer

                ' The count includes site, which is written ahead of the corners; 5 corners give 6
                ' coordinate pairs.
                npolyLen = vList.Count + 1
                writer.Write(npolyLen)
                writer.Write(site.x)
                writer.Write(site.y)
                For Each pL In vList
                    writer.Write(pL.x)
                    writer.Write(pL.y)
                Next pL

                indPoly += 1
            Next iVertex
            If (bFrmProg) Then
                frmProg.Hide()
            End If
            writer.Close()
            ' A negative count marks success, which keeps it apart from the positive error codes.
            ' For example, 250 polygons written returns -250.
            wThiessenPolygons = -indPoly
            Exit Function
        Catch ex As Exception
            ' The version string is added to the logged message. The writer is closed, and
            ' whatever records were already written stay in the file.
            ET_WriteLogEntry("!" + ex.Message + ET_GetVerString(), "wThiessenPolygons", False)
            writer.Close()
            wThiessenPolygons = 1000099
            Exit Function
        End Try
cleanup:
    End Function
End Class
