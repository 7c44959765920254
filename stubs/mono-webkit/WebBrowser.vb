' Stand-in for a browser engine (not a real one): loads pages with HttpWebRequest, reads them with HtmlAgilityPack
' and hands them to Mono's WebBrowser control through Mono.WebBrowser's interfaces. No scripts, no rendering.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports HtmlAgilityPack
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit
    'Lo que crea Mono.WebBrowser.Manager. Visual Basic no puede implementar IWebBrowser (su evento CreateNewWindow
    'devuelve Boolean), así que cada instancia es el proxy transparente de un Motor, que atiende sus llamadas.
    <Motor> Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    Public Class MotorAttribute
        Inherits ProxyAttribute
        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return New Motor().GetTransparentProxy
        End Function
    End Class

    Public Class Motor
        Inherits RealProxy
        Implements INavigation
        Private oEvents As New Hashtable
        Private oCookies As New CookieContainer
        Private oDocument As Nodo

        Public Sub New()
            MyBase.New(GetType(IWebBrowser))
        End Sub

        'Una llamada a IWebBrowser: guarda los manejadores de sus eventos, y lo demás lo hace el miembro de Motor
        'del mismo nombre; sin él, no hace nada.
        Public Overrides Function Invoke(msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then Return Services.EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy)
            Dim oCall As IMethodCallMessage = msg
            Dim oMethod As MethodInfo = GetType(Motor).GetMethod(oCall.MethodName, oCall.MethodSignature)
            Dim oResult As Object = Nothing
            If oCall.MethodName.StartsWith("add_") Then
                oEvents(oCall.MethodName.Substring(4)) = [Delegate].Combine(oEvents(oCall.MethodName.Substring(4)), oCall.Args(0))
            ElseIf oCall.MethodName.StartsWith("remove_") Then
                oEvents(oCall.MethodName.Substring(7)) = [Delegate].Remove(oEvents(oCall.MethodName.Substring(7)), oCall.Args(0))
            ElseIf oMethod IsNot Nothing Then
                oResult = oMethod.Invoke(Me, oCall.Args)
            Else
                Dim oType As Type = CType(oCall.MethodBase, MethodInfo).ReturnType
                If oType.IsValueType AndAlso oType IsNot GetType(Void) Then oResult = Activator.CreateInstance(oType)
            End If
            Return New ReturnMessage(oResult, Nothing, 0, oCall.LogicalCallContext, oCall)
        End Function
        Private Sub Raise(sEvent As String, e As EventArgs)
            CType(oEvents(sEvent), [Delegate])?.DynamicInvoke(Me, e)
        End Sub

        ''' <summary>
        ''' Ignores the window handle and size and draws nothing, returning True; a real engine
        ''' renders pages into that window.
        ''' </summary>
        Public Function Load(handle As IntPtr, width As Integer, height As Integer) As Boolean
            Return True
        End Function
        Public ReadOnly Property Document As IDocument
            Get
                Return oDocument
            End Get
        End Property
        Public ReadOnly Property Navigation As INavigation
            Get
                Return Me
            End Get
        End Property

        Public Property Flag As Boolean Implements INavigation.CanGoBack, INavigation.CanGoForward
        Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount
        ''' <summary>
        ''' No history is kept: Back and Forward always return False, and Home, Reload and Stop
        ''' below do nothing, where a real browser would navigate.
        ''' </summary>
        Public Function Back() As Boolean Implements INavigation.Back, INavigation.Forward
            Return False
        End Function
        Public Sub [Stop]() Implements INavigation.Home, INavigation.Reload, INavigation.Stop
        End Sub
        Public Sub Reload(iOption As ReloadOption) Implements INavigation.Reload
        End Sub
        Public Sub Go(index As Integer) Implements INavigation.Go
        End Sub
        Public Sub Go(index As Integer, relative As Boolean) Implements INavigation.Go
        End Sub
        ''' <summary>
        ''' The URL and flags are ignored, so this overload loads nothing; a real browser would
        ''' navigate to the URL.
        ''' </summary>
        Public Sub Go(url As String, flags As LoadFlags) Implements INavigation.Go
        End Sub
        Public Sub Go(url As String) Implements INavigation.Go
            Go(url, "GET", Nothing)
        End Sub

        'Carga la página (POST si lleva datos) y avisa al control como lo haría un motor real.
        Friend Sub Go(sUrl As String, sMethod As String, sData As String)
            Dim oRequest As HttpWebRequest = WebRequest.Create(sUrl)
            oRequest.CookieContainer = oCookies
            oRequest.Method = sMethod
            If sData IsNot Nothing Then
                oRequest.ContentType = "application/x-www-form-urlencoded"
                Using sW As New StreamWriter(oRequest.GetRequestStream)
                    sW.Write(sData)
                End Using
            End If
            Dim oResponse As WebResponse
            Try
                oResponse = oRequest.GetResponse
            Catch ex As WebException
                oResponse = ex.Response
            End Try
            Dim oHtml As New HtmlDocument With {.OptionOutputOriginalCase = True}
            If oResponse IsNot Nothing Then
                sUrl = oResponse.ResponseUri.AbsoluteUri
                Using sR As New StreamReader(oResponse.GetResponseStream, Text.Encoding.UTF8)
                    oHtml.LoadHtml(sR.ReadToEnd)
                End Using
            End If
            oDocument = New Nodo(Me, oHtml.DocumentNode, sUrl)
            Raise("LoadStarted", New LoadStartedEventArgs(sUrl, ""))
            Raise("LoadCommited", New LoadCommitedEventArgs(sUrl))
            Raise("ProgressChanged", New ProgressChangedEventArgs(100, 100))
            Raise("LoadFinished", New LoadFinishedEventArgs(sUrl))
        End Sub
    End Class

    'Un nodo de la página. Hace también de documento: el Owner de un elemento es él mismo,
    'así InvokeScript("eval ('click()');") sabe qué elemento pulsar.
    Public Class Nodo
        Implements IDocument, IElement
        Private oBrowser As Motor
        Private oNode As HtmlNode
        Private sUrl As String

        Public Sub New(iBrowser As Motor, iNode As HtmlNode, iUrl As String)
            oBrowser = iBrowser
            oNode = iNode
            sUrl = iUrl
        End Sub

        Public Function GetElementById(id As String) As IElement Implements IDocument.GetElementById
            Dim _Node As HtmlNode = oNode.OwnerDocument.GetElementbyId(id)
            If _Node Is Nothing Then Return Nothing
            Return New Nodo(oBrowser, _Node, sUrl)
        End Function
        Public Function GetElementsByTagName(tag As String) As IElementCollection Implements IDocument.GetElementsByTagName, IElement.GetElementsByTagName
            Dim _List As New Lista
            For Each _Node As HtmlNode In oNode.Descendants(tag.ToLower)
                _List.Add(New Nodo(oBrowser, _Node, sUrl))
            Next
            Return _List
        End Function
        Public Property InnerText As String Implements IElement.InnerText
            Get
                Return HtmlEntity.DeEntitize(oNode.InnerText)
            End Get
            Set(value As String)
                ' Only an input element's value attribute changes; a DOM would replace any
                ' element's text content.
                If oNode.Name = "input" Then oNode.SetAttributeValue("value", value)
            End Set
        End Property
        ''' <summary>
        ''' Its setter, like OuterHTML's, does nothing, while a DOM would parse the markup into the
        ''' element.
        ''' </summary>
        Public Property InnerHTML As String Implements IElement.InnerHTML
            Get
                Return oNode.InnerHtml
            End Get
            Set(value As String)
            End Set
        End Property
        Public Property OuterHTML As String Implements IElement.OuterHTML
            Get
                Return oNode.OuterHtml
            End Get
            Set(value As String)
            End Set
        End Property
        Public ReadOnly Property TagName As String Implements IElement.TagName
            Get
                Return oNode.Name.ToUpper
            End Get
        End Property
        Public Function GetAttribute(name As String) As String Implements IElement.GetAttribute
            Return HtmlEntity.DeEntitize(oNode.GetAttributeValue(name, ""))
        End Function
        ''' <summary>
        ''' Always False, even when the attribute is present, unlike a DOM.
        ''' </summary>
        Public Function HasAttribute(name As String) As Boolean Implements IElement.HasAttribute
            Return False
        End Function
        ''' <summary>
        ''' Ignored here; a DOM would add or change the attribute.
        ''' </summary>
        Public Sub SetAttribute(name As String, value As String) Implements IElement.SetAttribute
        End Sub
        Public ReadOnly Property Url As String Implements IDocument.Url
            Get
                Return sUrl
            End Get
        End Property
        Public ReadOnly Property Owner As IDocument Implements INode.Owner
            Get
                Return Me
            End Get
        End Property

        'Pulsa el elemento: un enlace carga su href, un botón de envío manda su formulario.
        Public Function InvokeScript(script As String) As String Implements IDocument.InvokeScript
            ' No JavaScript runs: a script containing click() clicks this element, and every
            ' script gives an empty string, whatever a browser would evaluate it to.
            If Not script.Contains("click()") Then Return String.Empty
            If oNode.Name = "a" Then
                oBrowser.Go(New Uri(New Uri(sUrl), HtmlEntity.DeEntitize(oNode.GetAttributeValue("href", ""))).AbsoluteUri)
            ElseIf oNode.Name = "button" OrElse oNode.GetAttributeValue("type", "").ToLower = "submit" Then
                Dim _Form As HtmlNode = oNode.Ancestors("form").FirstOrDefault
                If _Form Is Nothing Then Return String.Empty
                Dim _Data As String = String.Join("&", From _Input In _Form.Descendants("input") Where _Input.GetAttributeValue("name", "").Length > 0
                                                       Select Uri.EscapeDataString(_Input.GetAttributeValue("name", "")) & "=" & Uri.EscapeDataString(New Nodo(oBrowser, _Input, sUrl).GetAttribute("value")))
                Dim _Action As String = New Uri(New Uri(sUrl), HtmlEntity.DeEntitize(_Form.GetAttributeValue("action", ""))).AbsoluteUri
                If _Form.GetAttributeValue("method", "get").ToLower = "post" Then
                    oBrowser.Go(_Action, "POST", _Data)
                Else
                    oBrowser.Go(_Action.Split("?"c)(0) & "?" & _Data, "GET", Nothing)
                End If
            End If
            Return String.Empty
        End Function

        Public Overrides Function GetHashCode() As Integer Implements INode.GetHashCode, IElement.GetHashCode, IDocument.GetHashCode
            Return oNode.GetHashCode
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean Implements INode.Equals
            Return MyBase.Equals(obj)
        End Function
        Public Event NodeEvent As NodeEventHandler Implements INode.Click, INode.DoubleClick, INode.KeyDown, INode.KeyPress, INode.KeyUp, INode.MouseDown, INode.MouseEnter, INode.MouseLeave, INode.MouseMove, INode.MouseOver, INode.MouseUp, INode.OnFocus, INode.OnBlur
        Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped
        ''' <summary>
        ''' All these properties share one field, so the title, cookie or charset read back whatever
        ''' was last assigned, not the page's own values.
        ''' </summary>
        Public Property Text As String Implements INode.LocalName, INode.Value, IElement.OuterText, IElement.Style, IDocument.ActiveLinkColor, IDocument.Background, IDocument.BackColor, IDocument.Charset, IDocument.Cookie, IDocument.Domain, IDocument.ForeColor, IDocument.LinkColor, IDocument.Title, IDocument.VisitedLinkColor
        Public Property Number As Integer Implements IElement.ClientWidth, IElement.ClientHeight, IElement.ScrollHeight, IElement.ScrollWidth, IElement.ScrollLeft, IElement.ScrollTop, IElement.OffsetHeight, IElement.OffsetWidth, IElement.OffsetLeft, IElement.OffsetTop, IElement.TabIndex
        Public Property Disabled As Boolean Implements IElement.Disabled
        Public ReadOnly Property Type As NodeType Implements INode.Type
        Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
        Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
        Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
        Public ReadOnly Property Node As INode Implements INode.FirstChild, INode.LastChild, INode.Next, INode.Parent, INode.Previous
        Public ReadOnly Property Element As IElement Implements IElement.OffsetParent, IDocument.Active, IDocument.Body, IDocument.DocumentElement
        Public ReadOnly Property Elements As IElementCollection Implements IElement.All, IElement.Children, IDocument.Anchors, IDocument.Applets, IDocument.Forms, IDocument.Images, IDocument.Links
        Public ReadOnly Property ContentStream As Stream Implements IElement.ContentStream
        Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType
        Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation
        Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets
        Public ReadOnly Property Window As IWindow Implements IDocument.Window
        Public Function InsertBefore(newChild As INode, refChild As INode) As INode Implements INode.InsertBefore, INode.ReplaceChild
            Return Nothing
        End Function
        Public Function AppendChild(child As INode) As INode Implements INode.AppendChild, INode.RemoveChild
            Return Nothing
        End Function
        Public Function AppendChild(child As IElement) As IElement Implements IElement.AppendChild
            Return Nothing
        End Function
        Public Sub Write(text As String) Implements INode.FireEvent, IDocument.Write
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As EventHandler) Implements INode.AttachEventHandler, INode.DetachEventHandler
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As [Delegate]) Implements INode.AttachEventHandler, INode.DetachEventHandler
        End Sub
        Public Sub Blur() Implements IElement.Blur, IElement.Focus
        End Sub
        Public Sub ScrollIntoView(alignWithTop As Boolean) Implements IElement.ScrollIntoView
        End Sub
        ''' <summary>
        ''' Like CreateElement and GetElement below, gives Nothing rather than a new node.
        ''' </summary>
        Public Function CreateAttribute(name As String) As IAttribute Implements IDocument.CreateAttribute
            Return Nothing
        End Function
        Public Function CreateElement(tagName As String) As IElement Implements IDocument.CreateElement
            Return Nothing
        End Function
        Public Function GetElement(x As Integer, y As Integer) As IElement Implements IDocument.GetElement
            Return Nothing
        End Function
    End Class

    'Lista de elementos: ArrayList ya da Count, Item y el recorrido.
    Public Class Lista
        Inherits ArrayList
        Implements IElementCollection
        Public Property Element(index As Integer) As IElement Implements IElementCollection.Item
            Get
                Return MyBase.Item(index)
            End Get
            Set(value As IElement)
                MyBase.Item(index) = value
            End Set
        End Property
        Public Property Node(index As Integer) As INode Implements INodeList.Item
            Get
                Return MyBase.Item(index)
            End Get
            Set(value As INode)
                MyBase.Item(index) = value
            End Set
        End Property
        Public Overrides Function GetHashCode() As Integer Implements IElementCollection.GetHashCode, INodeList.GetHashCode
            Return MyBase.GetHashCode
        End Function
    End Class
End Namespace
