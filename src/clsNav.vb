Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Xml

''' <summary>
''' Drives a hidden WebBrowser through one blocking session. The session can check for an
''' application update, refresh a local XML configuration and load selectors and texts from it. It
''' then opens the start page, fills and submits the login form, scrapes notification items, the
''' user's name and a user ID, clicks the logout link and disposes of the browser. Each navigating
''' step sets IsNavigating, starts a navigation or click and calls Wait, which pumps messages until
''' the DocumentCompleted handler clears the flag or a timeout passes. Results leave only through
''' events: status text, progress values and style, the final message text and the scraped ID. Page
''' lookups try element IDs first and, when UsePlanB is set, fall back to regex matching over
''' elements of a given tag.
''' </summary>
Public Class clsNav
    Public Event ProgressChanged(ByVal iCurrent As Long, ByVal iMaximum As Long)
    Public Event ProgressBarChanged(ByVal iStyle As Integer)
    Public Event ActionChanged(ByVal iAction As String)
    Public Event MessagesObtained(ByVal iMessages As String)
    Public Event UserObtained(ByVal iUID As String)
    ''' <summary>
    ''' Created in InitializeWebBrowser; being WithEvents, the Handles clauses below attach to each
    ''' instance assigned here.
    ''' </summary>
    Private WithEvents WB As WebBrowser
#Region " Variables "
    Private Const _ON As Boolean = True
    Private Const _OFF As Boolean = False
    Private Const HWND_BROADCAST As Integer = &HFFFF&
    Private Const SMTO_ABORTIFHUNG As Integer = &H2
    Private Const WM_SETTINGCHANGE As Integer = &H1A
    Private Const _EVENT As String = "click"
    Private Const BLANK_URL As String = "about:blank"
    ''' <summary>
    ''' The first XMP element of this page holds the configuration text that ReplaceIfNewer compares
    ''' with the local file.
    ''' </summary>
    Private Const XML_PATH As String = "http://www.app.example/TM2_Config.html"
    ''' <summary>
    ''' The query value is the stored registry value, or 0 when there is none; the first XMP element
    ''' of the reply holds a version number.
    ''' </summary>
    Private Const VERSION_PATH As String = "http://www.vendor.example/check-for-tuentimonitor-updates.asp?u="
    Private Const CONFIG_FILE As String = "TM2_Config.xml"
    ''' <summary>
    ''' Compared as an integer with the reply from VERSION_PATH: a reply of 201 prompts the user,
    ''' while 200 or lower does nothing.
    ''' </summary>
    Private Const CURRENT_VERSION As Integer = 200
    Friend Const REGISTRY_KEY As String = "SOFTWARE\\SELNOVIA Design\\Tuenti Monitor"
    ''' <summary>
    ''' Set on before each navigation or click, then cleared by WebBrowserEvent_Complete or by Wait
    ''' on timeout; Wait polls it.
    ''' </summary>
    Private IsNavigating As Boolean = False
    Private LastURL As String = String.Empty
    Private Email As String = String.Empty
    Private Password As String = String.Empty
    Private UpdateXML As Boolean = True
    Private UpdateApp As Boolean = True
    ''' <summary>
    ''' These selector, regex and text defaults apply until LoadVariablesFromXML finds a matching
    ''' node and overwrites them.
    ''' </summary>
    Private ID_Email As String = "input_email"
    Private ID_Password As String = "input_password"
    Private ID_Button As String = "submit"
    Private ID_Container As String = "main_info"
    Private ID_Content As String = "li"
    Private TAG_Email As String = "input"
    Private TAG_Password As String = "input"
    Private TAG_Button As String = "input"
    Private TAG_Container As String = "div"
    Private URL_Start As String = "http://www.tuenti.com/"
    Private URL_Error As String = "func=do_login"
    ''' <summary>
    ''' The pattern has only the named group NAME, so the Groups(1) used in GetMessages refers to
    ''' that group; the same holds for UID below.
    ''' </summary>
    Private REX_Name As String = "Ver tu perfil.*?>(?<NAME>.*?)<"
    Private REX_UserID As String = "header_search_text_input.*?\[(?<UID>.*?)\]"
    Private REX_Logout As String = "title=Salir.*?>Salir"
    Private TAG_UserID As String = "input"
    Private TAG_Name As String = "a"
    Private TAG_Logout As String = "a"
    Private REGISTRY_SOUND_PATH As String = "Appevents\\schemes\\apps\\Explorer\\Navigating\\."
    ''' <summary>
    ''' Timeouts in seconds: GetMessages uses the document value while waiting for the container,
    ''' and Wait uses the navigation value for every page load.
    ''' </summary>
    Private SECONDS_2_WAIT_4_DOCUMENT_READY As Integer = 60
    Private SECONDS_2_WAIT_4_NAVIGATION_READY As Integer = 60
    ''' <summary>
    ''' When True, Login and GetMessages fall back to regex matching if lookups by ID fail.
    ''' </summary>
    Private UsePlanB As Boolean = False
    Private TEXT_1 As String = "Conectando a Tuenti..."
    Private TEXT_2 As String = "Comprobando usuario y contraseña..."
    Private TEXT_3 As String = "Email o contraseña erróneos"
    Private TEXT_4 As String = "Desconectando..."
    Private TEXT_5 As String = "Obteniendo mensajes..."
    Private TEXT_6 As String = "   No hay novedades"
    Private TEXT_7 As String = "Avisos para usuario:"
    Private TEXT_8 As String = "Avisos para "
    Private TEXT_9 As String = "Actualizando configuración..."
    Private TEXT_10 As String = "Buscando actualizaciones..."
    ''' <summary>
    ''' Filled once in GetMessages; a non-empty value stops later matches from replacing it.
    ''' </summary>
    Private Tuenti_User As String = String.Empty
    Private Tuenti_UID As String = String.Empty
#End Region
    ''' <summary>
    ''' Only stores the settings; no browser exists and nothing runs until StartProcess.
    ''' </summary>
    Public Sub New(ByVal iUser As String, ByVal iPassword As String, ByVal iUpdateXML As Boolean, ByVal iUpdateApp As Boolean)
        Email = iUser
        Password = iPassword
        UpdateXML = iUpdateXML
        UpdateApp = iUpdateApp
    End Sub
    Private Sub WB_DocumentCompleted(sender As Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WB.DocumentCompleted
        WebBrowserEvent_Complete(e)
    End Sub
    Private Sub WB_ProgressChanged(sender As Object, e As System.Windows.Forms.WebBrowserProgressChangedEventArgs) Handles WB.ProgressChanged
        WebBrowserEvent_ProgressChanged(e)
    End Sub
    ''' <summary>
    ''' Forwards only reports where 0 &lt;= current &lt;= maximum, so negative or overshooting
    ''' values never reach listeners.
    ''' </summary>
    Private Sub WebBrowserEvent_ProgressChanged(ByVal iE As WebBrowserProgressChangedEventArgs)
        If iE.CurrentProgress > -1 And iE.CurrentProgress <= iE.MaximumProgress Then
            RaiseEvent ProgressChanged(iE.CurrentProgress, iE.MaximumProgress)
        End If

    End Sub
    ''' <summary>
    ''' ReadyState is checked because DocumentCompleted can fire for inner frames before the page is
    ''' done; about:blank is ignored so a blank document cannot end a wait early.
    ''' </summary>
    Private Sub WebBrowserEvent_Complete(ByVal iE As WebBrowserDocumentCompletedEventArgs)

        If WB.ReadyState = WebBrowserReadyState.Complete And Not iE.Url.ToString.Equals(BLANK_URL) Then
            LastURL = iE.Url.ToString.Replace("/", String.Empty)
            IsNavigating = False
        End If

    End Sub
    ''' <summary>
    ''' The order matters: the browser must exist before any navigation, updates precede
    ''' LoadVariablesFromXML so a refreshed file is read, messages and logout run only after a
    ''' successful login, and Unload follows whether login succeeded or not.
    ''' </summary>
    Public Sub StartProcess()

        InitializeWebBrowser()

        If UpdateApp Then
            TryUpdatingApp()
        End If

        If UpdateXML Then
            TryUpdatingXML()
        End If

        LoadVariablesFromXML()

        StartTuenti()

        If Login(Email, Password) Then
            GetMessages()
            Logout()
        End If
        Unload()

    End Sub
    ''' <summary>
    ''' Suppressing script errors keeps error dialogs from stopping the message-pumping loops that
    ''' the other steps rely on.
    ''' </summary>
    Private Sub InitializeWebBrowser()
        WB = New WebBrowser
        WB.ScriptErrorsSuppressed = _ON
        WB.AllowNavigation = _ON
    End Sub
    Private Sub TryUpdatingXML()

        IsNavigating = _ON
        RaiseEvent ActionChanged(TEXT_9)
        WB.Navigate(XML_PATH)
        Wait()
        ReplaceIfNewer()

    End Sub
    ''' <summary>
    ''' The random GUID makes every request URL differ even for the same stored value;
    ''' CheckIfUpdateAvailable reads the page only after Wait returns.
    ''' </summary>
    Private Sub TryUpdatingApp()

        IsNavigating = _ON
        RaiseEvent ActionChanged(TEXT_10)
        Dim _UID As String = GetUIDFromRegistry()
        If _UID IsNot Nothing AndAlso _UID.Length > 0 Then
            WB.Navigate(String.Format("{0}{1}&rnd={2}", VERSION_PATH, _UID, Guid.NewGuid().ToString))
        Else
            WB.Navigate(String.Format("{0}0", VERSION_PATH))
        End If
        Wait()
        CheckIfUpdateAvailable()

    End Sub
    ''' <summary>
    ''' Opens the current user's subkey for writing, creating it first when absent, and reads the
    ''' UData value. Any exception yields an empty string; a missing value can come back as Nothing,
    ''' which the caller treats like an empty string.
    ''' </summary>
    Private Function GetUIDFromRegistry() As String
        Try
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
            Dim RegistryKey As Microsoft.Win32.RegistryKey = key.OpenSubKey(REGISTRY_KEY, True)

            If RegistryKey Is Nothing Then
                key.CreateSubKey(REGISTRY_KEY).Close()
                RegistryKey = key.OpenSubKey(REGISTRY_KEY, True)
            End If

            key = Nothing

            If RegistryKey IsNot Nothing Then
                Dim _UData As String = CStr(RegistryKey.GetValue("UData"))
                RegistryKey.Close()
                Return _UData
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' The prompt appears only when the first XMP element's text is numeric and above
    ''' CURRENT_VERSION; answering Yes opens the site with the default shell handler. All exceptions
    ''' are swallowed, so a failed check is silent.
    ''' </summary>
    Private Sub CheckIfUpdateAvailable()
        Try
            If WB.Document IsNot Nothing Then
                If WB.Document.GetElementsByTagName("XMP").Count > 0 Then
                    Dim Response As String = WB.Document.GetElementsByTagName("XMP")(0).InnerHtml
                    If IsNumeric(Response) AndAlso CInt(Response) > CURRENT_VERSION Then
                        If MessageBox.Show("Hay una nueva versión de Tuenti Monitor disponible. Desea descargarla?", "Tuenti Monitor 2.0", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                            Process.Start("http://www.app.example")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' A missing local file counts as empty, so any non-blank download creates it. Both texts are
    ''' trimmed before comparing, and the file is overwritten in UTF-8 only when they differ. All
    ''' exceptions are swallowed.
    ''' </summary>
    Private Sub ReplaceIfNewer()
        Try
            If WB.Document IsNot Nothing Then
                If WB.Document.GetElementsByTagName("XMP").Count > 0 Then
                    Dim _Contents As String = WB.Document.GetElementsByTagName("XMP")(0).InnerHtml
                    Dim _Prev As String = String.Empty
                    If IO.File.Exists(String.Format("{0}\{1}", Application.StartupPath, CONFIG_FILE)) Then
                        Dim sR As New IO.StreamReader(String.Format("{0}\{1}", Application.StartupPath, CONFIG_FILE), System.Text.Encoding.UTF8)
                        _Prev = sR.ReadToEnd
                        sR.Close()
                    End If

                    If Not _Contents.Trim.Equals(_Prev.Trim) Then
                        Dim sw As New IO.StreamWriter(String.Format("{0}\{1}", Application.StartupPath, CONFIG_FILE), False, System.Text.Encoding.UTF8)
                        sw.WriteLine(_Contents)
                        sw.Close()
                    End If

                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Setting XmlResolver to Nothing stops external resources such as DTDs from being fetched
    ''' while loading. If the file is absent, Load throws and the exception propagates to
    ''' StartProcess.
    ''' </summary>
    Public Sub LoadVariablesFromXML()
        Dim XmlConfigDoc As New XmlDocument
        XmlConfigDoc.XmlResolver = Nothing
        XmlConfigDoc.Load(String.Format("{0}\{1}", Application.StartupPath, CONFIG_FILE))
        'Comprobar si alguna de las variables ha cambiado.
        ID_Email = ReadField(XmlConfigDoc, "Config/Actions/Email", ID_Email)
        ID_Password = ReadField(XmlConfigDoc, "Config/Actions/Password", ID_Password)
        ID_Button = ReadField(XmlConfigDoc, "Config/Actions/Button", ID_Button)
        ID_Container = ReadField(XmlConfigDoc, "Config/Notifications/Container", ID_Container)
        ID_Content = ReadField(XmlConfigDoc, "Config/Notifications/Content", ID_Content)
        ' A path ending in "/@tag" selects that attribute of the element, so one element supplies
        ' both the ID (its text) and the tag name.
        TAG_Email = ReadField(XmlConfigDoc, "Config/Actions/Email/@tag", TAG_Email)
        TAG_Password = ReadField(XmlConfigDoc, "Config/Actions/Password/@tag", TAG_Password)
        TAG_Button = ReadField(XmlConfigDoc, "Config/Actions/Button/@tag", TAG_Button)
        TAG_Logout = ReadField(XmlConfigDoc, "Config/Actions/Logout/@tag", TAG_Logout)
        TAG_Container = ReadField(XmlConfigDoc, "Config/Notifications/Container/@tag", TAG_Container)
        'La configuración llega sin cifrar: sólo puede mover la página de inicio dentro del mismo sitio.
        Dim _Start As Uri = Nothing
        If Uri.TryCreate(ReadField(XmlConfigDoc, "Config/URLs/Start", URL_Start), UriKind.Absolute, _Start) AndAlso _Start.Host.Equals(New Uri(URL_Start).Host) Then URL_Start = _Start.OriginalString
        URL_Error = ReadField(XmlConfigDoc, "Config/URLs/Error", URL_Error)
        REX_Name = ReadField(XmlConfigDoc, "Config/UserData/Name", REX_Name)
        REX_UserID = ReadField(XmlConfigDoc, "Config/UserData/UID", REX_UserID)
        REX_Logout = ReadField(XmlConfigDoc, "Config/Actions/Logout", REX_Logout)
        TAG_UserID = ReadField(XmlConfigDoc, "Config/UserData/UID/@tag", TAG_UserID)
        TAG_Name = ReadField(XmlConfigDoc, "Config/UserData/Name/@tag", TAG_Name)

        REGISTRY_SOUND_PATH = ReadField(XmlConfigDoc, "Config/Settings/SoundPath", REGISTRY_SOUND_PATH)
        ' With isInteger True, ReadField converts through CInt and returns the number as text; a
        ' non-numeric node throws InvalidCastException here.
        SECONDS_2_WAIT_4_DOCUMENT_READY = ReadField(XmlConfigDoc, "Config/Settings/DocumentReadyTimeout", SECONDS_2_WAIT_4_DOCUMENT_READY, True)
        SECONDS_2_WAIT_4_NAVIGATION_READY = ReadField(XmlConfigDoc, "Config/Settings/NavigationReadyTimeout", SECONDS_2_WAIT_4_NAVIGATION_READY, True)

        TEXT_1 = ReadField(XmlConfigDoc, "Config/Texts/Text1", TEXT_1)
        TEXT_2 = ReadField(XmlConfigDoc, "Config/Texts/Text2", TEXT_2)
        TEXT_3 = ReadField(XmlConfigDoc, "Config/Texts/Text3", TEXT_3)
        TEXT_4 = ReadField(XmlConfigDoc, "Config/Texts/Text4", TEXT_4)
        TEXT_5 = ReadField(XmlConfigDoc, "Config/Texts/Text5", TEXT_5)
        TEXT_6 = ReadField(XmlConfigDoc, "Config/Texts/Text6", TEXT_6)
        TEXT_7 = ReadField(XmlConfigDoc, "Config/Texts/Text7", TEXT_7)
        TEXT_8 = ReadField(XmlConfigDoc, "Config/Texts/Text8", TEXT_8)
        TEXT_9 = ReadField(XmlConfigDoc, "Config/Texts/Text9", TEXT_9)
        TEXT_10 = ReadField(XmlConfigDoc, "Config/Texts/Text10", TEXT_10)

        ' The Boolean default reaches ReadField as the text "False". CBool accepts "True", "False"
        ' or numeric text, so a node holding "1" gives True.
        UsePlanB = CBool(ReadField(XmlConfigDoc, "Config/UsePlanB", UsePlanB))
    End Sub
    ''' <summary>
    ''' Returns the node's InnerText, or iDefault when the XPath matches nothing. With isInteger,
    ''' either source passes through CInt first, so "60" stays "60" but "abc" throws.
    ''' </summary>
    Private Function ReadField(ByVal iXML As XmlDocument, ByVal iPath As String, ByVal iDefault As String, Optional ByVal isInteger As Boolean = False) As String
        If iXML.SelectSingleNode(iPath) IsNot Nothing Then
            If isInteger Then Return CInt(iXML.SelectSingleNode(iPath).InnerText)
            Return iXML.SelectSingleNode(iPath).InnerText
        End If
        If isInteger Then Return CInt(iDefault)
        Return iDefault
    End Function
    Private Sub StartTuenti()
        RaiseEvent ActionChanged(TEXT_1)
        IsNavigating = _ON
        WB.Navigate(URL_Start) 'Empezamos en la URL de Tuenti.
        Wait() 'Esperamos...
    End Sub
    ''' <summary>
    ''' Plan A locates the three form elements by ID; Plan B runs only when UsePlanB is set and
    ''' locates them by regex. Each plan writes the credentials into InnerText, clicks the button
    ''' and waits. It then reports failure when the resulting URL contains URL_Error. If neither
    ''' plan finds all three elements, no click happens, the flag is cleared and the result is
    ''' False.
    ''' </summary>
    Private Function Login(ByVal iU As String, ByVal iP As String) As Boolean
        IsNavigating = _ON
        Email = iU
        Password = iP
        If Plan_A() Then
            WB.Document.GetElementById(ID_Email).InnerText = Email 'Escribimos el usuario.
            WB.Document.GetElementById(ID_Password).InnerText = Password 'Escribimos la clave.
            RaiseEvent ActionChanged(TEXT_2)
            WB.Document.GetElementById(ID_Button).InvokeMember(_EVENT) 'Clicamos en Entrar.
            Wait() 'Esperamos...
            ' Slashes are stripped before the search, so a configured URL_Error must not contain
            ' "/" to match.
            If LastURL.Replace("/", String.Empty).Contains(URL_Error) Then
                'Email y/o contraseña erróneos
                RaiseEvent MessagesObtained(TEXT_3)
                Return False
            End If
            Return True
        ElseIf UsePlanB AndAlso Plan_B() Then
            GetElementWithRegex(String.Format("<{0}.*?{1}.*?>", TAG_Email, ID_Email), TAG_Email).InnerText = Email
            GetElementWithRegex(String.Format("<{0}.*?{1}.*?>", TAG_Password, ID_Password), TAG_Password).InnerText = Password
            RaiseEvent ActionChanged(TEXT_2)
            GetElementWithRegex(String.Format("<{0}.*?{1}.*?>", TAG_Button, ID_Button), TAG_Button).InvokeMember(_EVENT) 'Clicamos en Entrar.
            Wait() 'Esperamos...
            If LastURL.Replace("/", String.Empty).Contains(URL_Error) Then
                'Email y/o contraseña erróneos
                RaiseEvent MessagesObtained(TEXT_3)
                Return False
            End If
            Return True
        End If
        IsNavigating = _OFF
        Return _OFF
    End Function
    ''' <summary>
    ''' True only when all three IDs resolve on the current document.
    ''' </summary>
    Private Function Plan_A() As Boolean
        If WB.Document.GetElementById(ID_Email) Is Nothing OrElse _
            WB.Document.GetElementById(ID_Password) Is Nothing OrElse WB.Document.GetElementById(ID_Button) Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds the same three patterns Login uses in its fallback branch and needs every one to find
    ''' an element.
    ''' </summary>
    Private Function Plan_B() As Boolean
        If GetElementWithRegex(String.Format("<{0}.*?{1}.*?>", TAG_Email, ID_Email), TAG_Email) Is Nothing OrElse _
            GetElementWithRegex(String.Format("<{0}.*?{1}.*?>", TAG_Password, ID_Password), TAG_Password) Is Nothing OrElse _
            GetElementWithRegex(String.Format("<{0}.*?{1}.*?>", TAG_Button, ID_Button), TAG_Button) Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' With the defaults, the email pattern is "&lt;input.*?input_email.*?&gt;". Each element of
    ''' iTag is tested on its OuterHtml, and it is accepted only when that HTML begins with the
    ''' match. The ID must therefore sit in the element's own opening tag, not in a nested child.
    ''' The first accepted element is returned, or Nothing when none qualifies.
    ''' </summary>
    Private Function GetElementWithRegex(ByVal iRegex As String, ByVal iTag As String) As HtmlElement
        Dim oRegex As New Regex(iRegex, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        For Each _Element As HtmlElement In WB.Document.GetElementsByTagName(iTag)
            Application.DoEvents()
            If oRegex.Match(_Element.OuterHtml).Captures.Count > 0 AndAlso _
            _Element.OuterHtml.Trim.StartsWith(oRegex.Match(_Element.OuterHtml).Captures(0).Value.Trim) Then
                Return _Element
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Clicks the first element of TAG_Logout whose HTML matches REX_Logout, ignoring case, and
    ''' waits once; with no match it returns without navigating.
    ''' </summary>
    Private Sub Logout()
        For Each _L As HtmlElement In WB.Document.GetElementsByTagName(TAG_Logout)
            Application.DoEvents()
            If Regex.IsMatch(_L.OuterHtml, REX_Logout, RegexOptions.IgnoreCase Or RegexOptions.Compiled) Then
                IsNavigating = _ON
                RaiseEvent ActionChanged(TEXT_4)
                _L.InvokeMember(_EVENT) 'Clicamos en Salir.
                Wait() 'Esperamos...
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' If the container is missing but the raw page text mentions its ID, this polls every 20 ms
    ''' for up to SECONDS_2_WAIT_4_DOCUMENT_READY seconds. The check uses lowercased HTML, so a
    ''' configured ID with capitals never triggers the wait.
    ''' </summary>
    Private Sub GetMessages()
        Dim _Start As Date = Date.Now
        Dim Tuenti_Notifications As String = String.Empty

        '<NOTIF!>
        RaiseEvent ActionChanged(TEXT_5)
        RaiseEvent ProgressBarChanged(ProgressBarStyle.Marquee)
        If WB.Document.GetElementById(ID_Container) Is Nothing Then
            If WB.Document.GetElementsByTagName("html")(0).OuterHtml.ToLower.Contains(ID_Container) Then
                While WB.Document.GetElementById(ID_Container) Is Nothing
                    Dim _End As Date = Date.Now
                    Dim _Difference As TimeSpan = _End.Subtract(_Start)
                    If _Difference.TotalSeconds >= SECONDS_2_WAIT_4_DOCUMENT_READY Then Exit While
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                End While
            End If
        End If

        If WB.Document.GetElementById(ID_Container) IsNot Nothing Then
            ' Each non-empty item adds a new line indented by three spaces; a container with no
            ' items adds TEXT_6 instead.
            If WB.Document.GetElementById(ID_Container).GetElementsByTagName(ID_Content) IsNot Nothing AndAlso WB.Document.GetElementById(ID_Container).GetElementsByTagName(ID_Content).Count > 0 Then
                For Each _C As HtmlElement In WB.Document.GetElementById(ID_Container).GetElementsByTagName(ID_Content)
                    Application.DoEvents()
                    If _C.InnerText IsNot Nothing AndAlso _C.InnerText.Length > 0 Then
                        Tuenti_Notifications &= String.Format("{0}   {1}", vbNewLine, _C.InnerText)
                    End If
                Next
            Else
                Tuenti_Notifications &= String.Format("{0}{1}", vbNewLine, TEXT_6)
            End If
        Else
            If UsePlanB Then
                ' The "{1,5}" quantifier allows one to five characters between tag and ID. For
                ' `<div id="main_info">` the five characters ` id="` fit exactly. Both GoTo jumps
                ' skip the final TEXT_6 append so it is not added twice.
                If GetElementWithRegex(String.Format("<{0}.{1}{2}.*?>", TAG_Container, "{1,5}", ID_Container), TAG_Container) IsNot Nothing Then
                    If GetElementWithRegex(String.Format("<{0}.{1}{2}.*?>", TAG_Container, "{1,5}", ID_Container), TAG_Container).GetElementsByTagName(ID_Content) IsNot Nothing Then
                        If GetElementWithRegex(String.Format("<{0}.{1}{2}.*?>", TAG_Container, "{1,5}", ID_Container), TAG_Container).GetElementsByTagName(ID_Content).Count > 0 Then
                            For Each _C As HtmlElement In GetElementWithRegex(String.Format("<{0}.{1}{2}.*?>", TAG_Container, "{1,5}", ID_Container), TAG_Container).GetElementsByTagName(ID_Content)
                                Application.DoEvents()
                                If _C.InnerText IsNot Nothing AndAlso _C.InnerText.Length > 0 Then
                                    Tuenti_Notifications &= String.Format("{0}   {1}", vbNewLine, _C.InnerText)
                                End If
                            Next
                            GoTo Exit_INNER_HTML
                        End If
                    End If
                    Tuenti_Notifications &= String.Format("{0}{1}", vbNewLine, TEXT_6)
                    GoTo Exit_INNER_HTML
                End If
            End If
            Tuenti_Notifications &= String.Format("{0}{1}", vbNewLine, TEXT_6)
        End If
Exit_INNER_HTML:


        '<USER>
        For Each _L As HtmlElement In WB.Document.GetElementsByTagName(TAG_Name)
            Application.DoEvents()
            If Regex.IsMatch(HttpUtility.HtmlDecode(_L.OuterHtml), REX_Name, RegexOptions.Compiled) Then
                If Tuenti_User.Length <= 0 Then
                    Tuenti_User = Regex.Match(HttpUtility.HtmlDecode(_L.OuterHtml), REX_Name, RegexOptions.Compiled).Groups(1).ToString()
                End If
                If Tuenti_User.Length > 0 Then Exit For
            End If
        Next
        ' The heading is TEXT_7 when no name was found, otherwise TEXT_8 followed by the name and
        ' a colon; the collected lines follow.
        If Tuenti_User.Length <= 0 Then
            RaiseEvent MessagesObtained(String.Format("{0}{1}{2}", TEXT_7, vbNewLine, Tuenti_Notifications))
        Else
            RaiseEvent MessagesObtained(String.Format("{0}{1}:{2}{3}", TEXT_8, Tuenti_User, vbNewLine, Tuenti_Notifications))
        End If

        '<UID>
        For Each _L As HtmlElement In WB.Document.GetElementsByTagName(TAG_UserID)
            Application.DoEvents()
            If Regex.IsMatch(HttpUtility.HtmlDecode(_L.OuterHtml), REX_UserID, RegexOptions.Compiled) AndAlso Tuenti_UID.Length = 0 Then
                Tuenti_UID = Regex.Match(HttpUtility.HtmlDecode(_L.OuterHtml), REX_UserID, RegexOptions.Compiled).Groups(1).ToString()
                If Tuenti_UID.Length > 0 Then
                    RaiseEvent UserObtained(Tuenti_UID)
                    Exit For
                End If
            End If
        Next
        ' Restores the continuous style after the marquee set at the start of this method.
        RaiseEvent ProgressBarChanged(ProgressBarStyle.Continuous)
    End Sub
    ''' <summary>
    ''' DoEvents lets the browser raise DocumentCompleted on this same thread; without it the flag
    ''' would never clear. On timeout the navigation is stopped and the flag cleared, so the caller
    ''' goes on with whatever page is loaded.
    ''' </summary>
    Private Sub Wait()
        Dim _Start As Date = Date.Now
        While IsNavigating = _ON
            Dim _End As Date = Date.Now
            Dim _Difference As TimeSpan = _End.Subtract(_Start)
            If _Difference.TotalSeconds >= SECONDS_2_WAIT_4_NAVIGATION_READY Then Exit While
            Application.DoEvents()
            Thread.Sleep(60)
        End While
        If IsNavigating Then
            WB.Stop()
            IsNavigating = _OFF
        End If
    End Sub
    ''' <summary>
    ''' Disposes of the browser and forces a collection with finalizers run, so its resources are
    ''' released before StartProcess returns.
    ''' </summary>
    Private Sub Unload()
        If WB IsNot Nothing Then WB.Dispose()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
End Class
