Namespace CabineTRACK.Talvonia.CoreUI

''' <summary>
''' Tools > Options: the settings the UI reads, namely the Core endpoint (one of the client endpoints
''' in the program's .config) and the log level. OK saves them; frmMain then reconnects with them.
''' </summary>
Public Class frmOptions
    Inherits Form

    Private ReadOnly cboEndpoint As New ComboBox With {.Width = 240}
    Private ReadOnly cboLogLevel As New ComboBox With {.Width = 240}
    Private WithEvents btnOK As New Button With {.Text = "OK"}
    Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        ' GetSection returns Nothing when the .config has no system.serviceModel/client section.
        ' The endpoint list then stays empty, but the combo keeps its default editable style, so a
        ' name can still be typed.
        Dim Client = CType(Configuration.ConfigurationManager.GetSection("system.serviceModel/client"), ServiceModel.Configuration.ClientSection)
        If Client IsNot Nothing Then
            For Each Endpoint As ServiceModel.Configuration.ChannelEndpointElement In Client.Endpoints
                cboEndpoint.Items.Add(Endpoint.Name)
            Next
        End If
        ' Text is set rather than SelectedItem, so a saved endpoint name that is not among the
        ' config's endpoints is still shown and kept.
        cboEndpoint.Text = App.Configuration.CoreUIClientSettings
        cboLogLevel.Items.AddRange([Enum].GetNames(GetType(RenleTro.Logger.LogLevel)))
        ' The list offers every name in RenleTro.Logger.LogLevel. The current value is shown as
        ' the text of Logger.Parse's result rather than the raw setting.
        cboLogLevel.Text = Logger.Parse(My.Settings.LogLevel).ToString()

        Dim tlpOptions As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(8)}
        tlpOptions.Controls.AddRange({New Label With {.Text = "Core endpoint", .AutoSize = True}, cboEndpoint,
                                      New Label With {.Text = "Log level", .AutoSize = True}, cboLogLevel})
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        pnlButtons.Controls.AddRange({btnCancel, btnOK})
        Controls.AddRange({tlpOptions, pnlButtons})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(380, 130)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        Text = "Options"
    End Sub

    ''' <summary>
    ''' Both texts are trimmed and saved as typed, without being checked against their lists. The
    ''' endpoint goes to App.Configuration and the log level to My.Settings, each written at once.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        App.Configuration.CoreUIClientSettings = cboEndpoint.Text.Trim()
        App.Configuration.Write()
        My.Settings.LogLevel = cboLogLevel.Text.Trim()
        My.Settings.Save()
        ' btnOK has no DialogResult of its own, so the dialog closes only here, after both saves.
        ' If either save throws, the dialog stays open.
        DialogResult = DialogResult.OK
    End Sub

End Class

End Namespace
