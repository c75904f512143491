''' <summary>
''' The main window: choose a meter by its name, connect, download its records into the grid, set
''' its clock, clear its memory and disconnect.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The program's strings, from Strings.resx.
    ''' </summary>
    Public rm As New Resources.ResourceManager("Teldalor.Strings", GetType(MainForm).Assembly)

    Private meterLib As New DownLoadPCLinkLib("")
    Private cboMeter As New ComboBox With {.Width = 220}
    Private WithEvents btnConnect As New Button With {.Text = "Connect", .AutoSize = True}
    Private nudCount As New NumericUpDown With {.Minimum = 0, .Maximum = 1000, .Value = 10, .Width = 60}
    Private nudUser As New NumericUpDown With {.Minimum = 0, .Maximum = 4, .Value = 1, .Width = 40}
    Private WithEvents btnDownload As New Button With {.Text = "Download", .AutoSize = True}
    Private WithEvents btnSetTime As New Button With {.Text = "Set time", .AutoSize = True}
    Private WithEvents btnClear As New Button With {.Text = "Clear memory", .AutoSize = True}
    Private WithEvents btnDisconnect As New Button With {.Text = "Disconnect", .AutoSize = True}
    Private lblResult As New Label With {.AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}
    Private grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}

    ''' <summary>
    ''' The running main form.
    ''' </summary>
    Public Shared ReadOnly Property [Default] As MainForm
        Get
            Return My.Forms.MainForm
        End Get
    End Property

    Public Sub New()
        Text = rm.GetString("FormTitle")
        ClientSize = New Drawing.Size(900, 420)
        cboMeter.Items.AddRange(New GetData().getMeterNames())
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange(New Control() {cboMeter, btnConnect, New Label With {.Text = "Records", .AutoSize = True}, nudCount,
                                             New Label With {.Text = "User", .AutoSize = True}, nudUser, btnDownload, btnSetTime, btnClear, btnDisconnect, lblResult})
        Controls.Add(grid)
        Controls.Add(bar)
    End Sub

    Private Sub ShowResult(ByVal job As String, ByVal result As Object)
        lblResult.Text = job & ": " & result.ToString
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        meterLib = New DownLoadPCLinkLib(cboMeter.Text)
        ShowResult("Connect", meterLib.ComWithMeter())
    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        Dim records As DataTable = meterLib.getLastNRecord(CShort(nudCount.Value), CShort(nudUser.Value))
        grid.DataSource = records
        ShowResult("Download", If(records Is Nothing, "no records", records.Rows.Count & " records"))
    End Sub

    Private Sub btnSetTime_Click(sender As Object, e As EventArgs) Handles btnSetTime.Click
        ShowResult("Set time", meterLib.setTime(DateTime.Now))
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ShowResult("Clear memory", meterLib.clearMemory(CByte(nudUser.Value)))
    End Sub

    Private Sub btnDisconnect_Click(sender As Object, e As EventArgs) Handles btnDisconnect.Click
        meterLib.disConnect()
        ShowResult("Disconnect", "done")
    End Sub
End Class
