' Stand-in for the servers that clsNav talks to (not the real ones): the social site, the maker's config page and its
' update service. An HTTP proxy on 127.0.0.1 that answers by the request's host, from the data it is given:
'   server.exe PUERTO cuentas.txt config.xml versión
' cuentas.txt: one account a line, email;contraseña;nombre;id;aviso1|aviso2|...
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web

Module Server
    Private oAccounts As New List(Of String())
    Private oSessions As New Dictionary(Of String, String())
    Private sConfig As String
    Private sVersion As String

    Sub Main(args As String())
        For Each sLine As String In File.ReadAllLines(args(1))
            If sLine.Contains(";") Then oAccounts.Add(sLine.Split(";"c))
        Next
        sConfig = File.ReadAllText(args(2))
        sVersion = args(3)
        Dim oListener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oListener.Start()
        Console.WriteLine("Escuchando en 127.0.0.1:" & args(0))
        Do
            ' Serves one connection at a time and closes it after a single reply, whereas HTTP/1.1
            ' servers normally keep connections open for further requests.
            Using oClient As TcpClient = oListener.AcceptTcpClient()
                Answer(oClient.GetStream)
            End Using
        Loop
    End Sub

    Private Sub Answer(oStream As NetworkStream)
        Dim sR As New StreamReader(oStream, Encoding.ASCII)
        Dim sRequest() As String = sR.ReadLine.Split(" "c)
        Dim sCookie As String = String.Empty
        Dim iLength As Integer = 0
        Dim sLine As String = sR.ReadLine
        While sLine.Length > 0
            If sLine.StartsWith("Cookie:", StringComparison.OrdinalIgnoreCase) Then sCookie = sLine
            ' Bodies are read only by Content-Length; a chunked request body is not understood as
            ' a real server would understand it.
            If sLine.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then iLength = CInt(sLine.Substring(15))
            sLine = sR.ReadLine
        End While
        Dim cBody(iLength - 1) As Char
        sR.ReadBlock(cBody, 0, iLength)

        Dim oUrl As New Uri(sRequest(1))
        Dim oQuery = HttpUtility.ParseQueryString(oUrl.Query)
        Dim sStatus As String = "200 OK"
        Dim sHeaders As String = String.Empty
        Dim sBody As String = String.Empty
        ' Every host other than these two gets the login site's pages, where a real proxy would
        ' forward the request to the named host.
        If oUrl.Host = "www.app.example" Then
            sBody = "<xmp>" & sConfig & "</xmp>"
        ElseIf oUrl.Host = "www.vendor.example" Then
            Console.WriteLine("u=" & oQuery("u"))
            sBody = "<xmp>" & sVersion & "</xmp>"
        Else
            Dim sSession As String = sCookie.Split({"sid="}, StringSplitOptions.None).Last.Split(";"c)(0)
            Dim sLocation As String = Nothing
            If oQuery("func") = "do_login" AndAlso sRequest(0) = "POST" Then
                Dim oForm = HttpUtility.ParseQueryString(New String(cBody))
                Dim sAccount() As String = oAccounts.Find(Function(a) a(0) = oForm("email") AndAlso a(1) = oForm("clave"))
                If sAccount IsNot Nothing Then
                    sSession = Guid.NewGuid.ToString("N")
                    oSessions(sSession) = sAccount
                    sHeaders = String.Format("Set-Cookie: sid={0}; Path=/{1}", sSession, vbCrLf)
                    sLocation = "/?m=home"
                End If
            ElseIf oQuery("func") = "logout" Then
                oSessions.Remove(sSession)
                sLocation = "/"
            End If
            If sLocation IsNot Nothing Then
                sStatus = "302 Found"
                sHeaders &= String.Format("Location: {0}{1}", New Uri(oUrl, sLocation).AbsoluteUri, vbCrLf)
            ElseIf oQuery("m") = "home" AndAlso oSessions.ContainsKey(sSession) Then
                sBody = Home(oSessions(sSession))
            Else
                sBody = "<form method=""post"" action=""/?func=do_login""><input id=""input_email"" name=""email"">" &
                        "<input id=""input_password"" name=""clave"" type=""password""><input id=""submit"" name=""entrar"" type=""submit"" value=""Entrar""></form>"
            End If
        End If

        Dim bBody() As Byte = Encoding.UTF8.GetBytes(String.Format("<html><body>{0}</body></html>", sBody))
        Dim bHead() As Byte = Encoding.ASCII.GetBytes(String.Format("HTTP/1.1 {0}{1}Content-Type: text/html; charset=utf-8{1}Content-Length: {2}{1}Connection: close{1}Proxy-Connection: close{1}{3}{1}",
                                                                   sStatus, vbCrLf, bBody.Length, sHeaders))
        oStream.Write(bHead, 0, bHead.Length)
        oStream.Write(bBody, 0, bBody.Length)
    End Sub

    'La portada de una cuenta: sus avisos, su nombre, su id y el enlace para salir.
    Private Function Home(sAccount() As String) As String
        Dim sItems As String = String.Concat(From sItem In sAccount(4).Split("|"c) Where sItem.Length > 0 Select "<li>" & HttpUtility.HtmlEncode(sItem) & "</li>")
        Return String.Format("<div id=""main_info""><ul>{0}</ul></div><a href=""/?m=profile"" title=""Ver tu perfil"">{1}</a>" &
                             "<input id=""header_search_text_input"" placeholder=""[{2}]""><a href=""/?func=logout"" title=Salir>Salir</a>",
                             sItems, HttpUtility.HtmlEncode(sAccount(2)), sAccount(3))
    End Function
End Module
