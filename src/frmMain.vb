''' <summary>
''' Builds one window where the user enters an email and password and chooses whether to refresh the
''' configuration and look for a new version; the button hands these to a new clsNav and starts it.
''' clsNav then drives the window only through its events: action text goes to the label, progress
''' values and style go to the bar, the messages text replaces the box's contents, and the user id
''' is written to the registry.
''' </summary>
Public Class frmMain
    Inherits Form
    Friend txtEmail As New TextBox With {.Width = 300}
    Friend txtPassword As New TextBox With {.Width = 300, .UseSystemPasswordChar = True}
    Friend chkUpdateXML As New CheckBox With {.Text = "Actualizar la configuración", .Width = 300}
    Friend chkUpdateApp As New CheckBox With {.Text = "Buscar una nueva versión", .Width = 300}
    Friend WithEvents btnStart As New Button With {.Text = "Ver avisos", .Width = 100}
    Friend lblAction As New Label With {.Width = 300}
    Friend pbProgress As New ProgressBar With {.Width = 300}
    Friend txtMessages As New TextBox With {.Width = 300, .Height = 150, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private WithEvents oNav As clsNav

    Public Sub New()
        Dim pnlMain As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(8)}
        pnlMain.Controls.AddRange({New Label With {.Text = "Email:"}, txtEmail, New Label With {.Text = "Contraseña:"}, txtPassword,
                                   chkUpdateXML, chkUpdateApp, btnStart, lblAction, pbProgress, txtMessages})
        Controls.Add(pnlMain)
        Text = "Avisos"
        ClientSize = New Drawing.Size(330, 420)
    End Sub
    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        ' Assigning the WithEvents field moves the handlers to the new object, so only the most
        ' recent clsNav updates the form.
        oNav = New clsNav(txtEmail.Text, txtPassword.Text, chkUpdateXML.Checked, chkUpdateApp.Checked)
        oNav.StartProcess()
    End Sub
    Private Sub oNav_ActionChanged(iAction As String) Handles oNav.ActionChanged
        lblAction.Text = iAction
    End Sub
    Private Sub oNav_ProgressChanged(iCurrent As Long, iMaximum As Long) Handles oNav.ProgressChanged
        ' Maximum is set before Value because ProgressBar throws when Value exceeds Maximum; for
        ' example, going from 40 of 40 to 50 of 100 would fail in the other order.
        pbProgress.Maximum = iMaximum
        pbProgress.Value = iCurrent
    End Sub
    Private Sub oNav_ProgressBarChanged(iStyle As Integer) Handles oNav.ProgressBarChanged
        ' The integer is taken as a ProgressBarStyle: 0 Blocks, 1 Continuous, 2 Marquee.
        pbProgress.Style = iStyle
    End Sub
    Private Sub oNav_MessagesObtained(iMessages As String) Handles oNav.MessagesObtained
        txtMessages.Text = iMessages
    End Sub
    Private Sub oNav_UserObtained(iUID As String) Handles oNav.UserObtained
        ' CreateSubKey opens the key, or creates it when missing, so each id received overwrites
        ' the previous UData value.
        Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(clsNav.REGISTRY_KEY)
            oKey.SetValue("UData", iUID)
        End Using
    End Sub
End Class
