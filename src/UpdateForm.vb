''' <summary>
''' Shows a progress bar and title label that follow the updater's events: once the form is shown it
''' starts the update in the application folder, and it closes on completion whatever success flag
''' arrives.
''' </summary>
Public Class UpdateForm
    Inherits Form

    Private WithEvents Updater As New UpdateMe
    Private ProgressUpdate As New ProgressBar With {.Dock = DockStyle.Top}
    Private LabelTitle As New Label With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Update Pro"
        Controls.Add(LabelTitle)
        Controls.Add(ProgressUpdate)
    End Sub

    Private Sub UpdateForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Updater.SubRunUpdate(My.Application.Info.DirectoryPath, "Wdic", "Wdic")
    End Sub

    Private Sub Updater_onStartUpdate(ByRef nCount As String, nTitle As String) Handles Updater.onStartUpdate
        ' nCount is a string converted implicitly, so non-numeric text or a value outside 0 to 100
        ' throws here.
        ProgressUpdate.Value = nCount
        LabelTitle.Text = nTitle
        Refresh()
    End Sub

    Private Sub Updater_onCompleteUpdate(onok As Boolean) Handles Updater.onCompleteUpdate
        Close()
    End Sub

End Class
