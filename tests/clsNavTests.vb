Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports Xunit

'Cada prueba arranca el servidor sustituto con sus propios datos y recorre clsNav como lo hace el programa,
'con el motor sustituto bajo el control WebBrowser.
Public Class clsNavTests
    Implements IDisposable
    Private ReadOnly sDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Each test rewrites this config file beside the application before clsNav runs, so every run
    ''' starts from known settings.
    ''' </summary>
    Private ReadOnly sConfig As String = Path.Combine(Application.StartupPath, "TM2_Config.xml")
    ''' <summary>
    ''' The server returns this as its config page; the settings test expects it saved exactly, plus
    ''' a trailing newline.
    ''' </summary>
    Private ReadOnly sPublished As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<Config><Texts><Text8>Novedades para </Text8></Texts></Config>"
    ''' <summary>
    ''' Expected text for Ana; her second notice is stored as "Adiós &amp; más" and sent
    ''' HTML-encoded, so this checks that it comes back decoded.
    ''' </summary>
    Private ReadOnly sAna As String = "Avisos para Ana:" & vbNewLine & vbNewLine & "   Hola" & vbNewLine & "   Adiós & más"
    Private oServer As Process
    Private oActions As New List(Of String)
    Private sMessages As String
    Private sUID As String

    Public Sub New()
        ' Makes Mono's WebBrowser control use its webkit engine, which in these tests is the
        ' Mono.WebKit.WebBrowser class.
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
        File.WriteAllText(sConfig, "<Config />")
        File.WriteAllLines(Path.Combine(sDir, "cuentas.txt"), {"ana@example.com;clave1;Ana;1001;Hola|Adiós & más", "luis@example.com;clave2;Luis;1002;"})
        File.WriteAllText(Path.Combine(sDir, "publicada.xml"), sPublished)
        ' Binding to port 0 lets the system pick a free port, which is read back and released for
        ' the server to take.
        Dim oFree As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oFree.Start()
        Dim iPort As Integer = CType(oFree.LocalEndpoint, IPEndPoint).Port
        oFree.Stop()
        oServer = Process.Start(New ProcessStartInfo("mono", String.Format("server.exe {0} cuentas.txt publicada.xml 200", iPort)) With
                                {.WorkingDirectory = sDir, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waits for the server's listening line so no request is sent before it accepts
        ' connections; it also keeps that line out of later reads of its output.
        oServer.StandardOutput.ReadLine()
        ' Sends every WebRequest, the engine's included, to the local server, which answers for
        ' the example hosts by name.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & iPort)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds a new instance for each test and disposes it afterwards, so each test
        ' starts and ends its own server.
        oServer.Kill()
    End Sub

    ''' <summary>
    ''' The tests read the collected actions, messages and id right after Run returns.
    ''' </summary>
    Private Sub Run(sEmail As String, sPassword As String, Optional bUpdateXML As Boolean = False)
        Dim oNav As New clsNav(sEmail, sPassword, bUpdateXML, False)
        AddHandler oNav.ActionChanged, Sub(s) oActions.Add(s)
        AddHandler oNav.MessagesObtained, Sub(s) sMessages &= s
        AddHandler oNav.UserObtained, Sub(s) sUID = s
        oNav.StartProcess()
    End Sub

    <Fact>
    Public Sub StartWindowShowsNotificationsAndSavesTheIdThatTheUpdateCheckSends()
        ' Removes any earlier UData, without error if it is absent, so the later assertion shows
        ' this click wrote it.
        Registry.CurrentUser.CreateSubKey(clsNav.REGISTRY_KEY).DeleteValue("UData", False)
        Using oForm As New frmMain
            oForm.Show()
            oForm.txtEmail.Text = "ana@example.com"
            oForm.txtPassword.Text = "clave1"
            oForm.btnStart.PerformClick()
            Assert.Equal(sAna, oForm.txtMessages.Text)
            Assert.Equal("1001", Registry.CurrentUser.OpenSubKey(clsNav.REGISTRY_KEY).GetValue("UData"))
            oForm.chkUpdateApp.Checked = True
            oForm.btnStart.PerformClick()
            ' The server prints the u query of each request to the vendor host; u=1001 shows that
            ' the id saved by the first click was sent, and the wait is limited to ten seconds.
            Dim tLine = oServer.StandardOutput.ReadLineAsync
            Assert.True(tLine.Wait(10000))
            Assert.Equal("u=1001", tLine.Result)
        End Using
    End Sub

    <Fact>
    Public Sub LoginReadsNotificationsUserAndLogsOut()
        Run("ana@example.com", "clave1")
        Assert.Equal(sAna, sMessages)
        Assert.Equal("1001", sUID)
        Assert.StartsWith("Conectando a ", oActions(0))
        Assert.Equal({"Comprobando usuario y contraseña...", "Obteniendo mensajes...", "Desconectando..."}, oActions.Skip(1))
        sMessages = Nothing
        ' With a profile name configured, the expected heading says usuario instead of the account
        ' name.
        File.WriteAllText(sConfig, "<Config><UserData><Name>Mi perfil</Name></UserData></Config>")
        Run("ana@example.com", "clave1")
        Assert.Equal(sAna.Replace("Ana:", "usuario:"), sMessages)
    End Sub

    <Fact>
    Public Sub WrongPasswordIsReported()
        Run("ana@example.com", "clave2")
        Assert.Equal("Email o contraseña erróneos", sMessages)
        ' A failed login must not raise UserObtained.
        Assert.Null(sUID)
    End Sub

    <Fact>
    Public Sub AccountWithoutNotificationsSaysSo()
        Run("luis@example.com", "clave2")
        Assert.Equal("Avisos para Luis:" & vbNewLine & vbNewLine & "   No hay novedades", sMessages)
    End Sub

    <Fact>
    Public Sub SettingsRefreshSavesThePublishedConfigAndUsesIt()
        Run("ana@example.com", "clave1", True)
        Assert.Equal(sPublished & Environment.NewLine, File.ReadAllText(sConfig))
        Assert.StartsWith("Novedades para Ana:", sMessages)
    End Sub

    <Fact>
    Public Sub PlanBFindsTheFieldsByTheirMarkupOnlyWhenAllowed()
        ' These values match the name attributes of the server's login form, so whether the login
        ' succeeds depends only on UsePlanB.
        File.WriteAllText(sConfig, "<Config><Actions><Email>email</Email><Password>clave</Password><Button>entrar</Button></Actions><UsePlanB>True</UsePlanB></Config>")
        Run("ana@example.com", "clave1")
        Assert.Equal("1001", sUID)
        sUID = Nothing
        File.WriteAllText(sConfig, "<Config><Actions><Email>email</Email><Password>clave</Password><Button>entrar</Button></Actions><UsePlanB>False</UsePlanB></Config>")
        Run("ana@example.com", "clave1")
        Assert.Null(sUID)
    End Sub
End Class
