''' <summary>
''' Progress window handed to the long jobs. initStep sets the caption, message and a bar of
''' max * stepSize units; updateProgress moves it (empty texts are kept). cancelPressed latches
''' once Cancel is clicked and is polled by the jobs between steps.
''' </summary>
Public Class frmRun

    Protected _cancelPressed As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property cancelPressed() As Boolean
        Get
            Return _cancelPressed
        End Get
    End Property

    Public Property progressMessage() As String
        Get
            Return lblMessage.Text
        End Get
        Set(ByVal value As String)
            lblMessage.Text = value
        End Set
    End Property

    Public Sub initStep(ByVal caption As String, ByVal message As String, ByVal value As Integer, ByVal max As Integer, ByVal stepSize As Integer)
        Me.Text = caption
        lblMessage.Text = message
        pbProgress.Minimum = 0
        pbProgress.Maximum = Math.Max(1, max * stepSize)
        pbProgress.Value = Math.Min(Math.Max(value, 0), pbProgress.Maximum)
        Application.DoEvents()
    End Sub

    Public Sub updateProgress(ByVal caption As String, ByVal message As String, ByVal value As Integer)
        If caption <> "" Then Me.Text = caption
        If message <> "" Then lblMessage.Text = message
        pbProgress.Value = Math.Min(Math.Max(value, 0), pbProgress.Maximum)
        ' Lets the window repaint and a Cancel click arrive while the job runs.
        Application.DoEvents()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        _cancelPressed = True
    End Sub

End Class
