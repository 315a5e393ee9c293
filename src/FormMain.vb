Public Class FormMain

    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The shell file operations of CommonFile use this form as their owner window.
        CommonFile.Owner = Me
    End Sub

End Class
