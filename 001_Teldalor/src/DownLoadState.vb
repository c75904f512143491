''' <summary>
''' The progress window of a download.
''' </summary>
Public Class DownLoadState
    Inherits Form

    Friend Label1 As New Label With {.Dock = DockStyle.Top}
    Friend ProgressBar1 As New ProgressBar With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Download"
        ClientSize = New Drawing.Size(300, 60)
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Controls.Add(Label1)
        Controls.Add(ProgressBar1)
    End Sub

    ''' <summary>
    ''' Shows the text and moves the bar one step.
    ''' </summary>
    Public Sub setContent(ByVal text As String)
        Label1.Text = text
        ProgressBar1.Increment(1)
        Refresh()
    End Sub
End Class
