''' <summary>
''' Form that minimizes, hides and closes itself as soon as it loads, so it is not left open for
''' use. Its closing, shown, paint and button handlers have empty bodies and do nothing when their
''' events fire.
''' </summary>
Public Class VBForm

    Private Sub VBForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'After Form load, form close
        Me.WindowState = FormWindowState.Minimized
        Me.Hide()
        Me.Close()
    End Sub

    Private Sub VBForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub

    Private Sub VBForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    End Sub

    Private Sub Button1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Button1.Paint

    End Sub

    Private Sub VBForm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    End Sub
End Class
