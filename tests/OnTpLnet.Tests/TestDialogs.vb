''' <summary>
''' Answers the next modal window (a message box or a dialog) that the code under test opens on
''' this thread, by pressing its accept button, or with OK where it has none.
''' </summary>
Module TestDialogs

    Public Sub AcceptNextDialog()
        Dim T As New Timer With {.Interval = 200}
        AddHandler T.Tick,
            Sub()
                For Each F As Form In Application.OpenForms
                    If F.Modal Then
                        T.Stop()
                        If F.AcceptButton IsNot Nothing Then F.AcceptButton.PerformClick() Else F.DialogResult = DialogResult.OK
                        Exit For
                    End If
                Next
            End Sub
        T.Start()
    End Sub

End Module
