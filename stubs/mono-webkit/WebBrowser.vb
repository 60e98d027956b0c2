''' <summary>
''' Stand-in browser engine for Mono's WebBrowser control, which has no engine on Debian. Mono loads it
''' from the assembly mono-webkit when MONO_BROWSER_ENGINE=webkit and creates this class. It fetches pages
''' over HTTP with cookies shared by every engine in the process, follows redirects, and raises the load
''' events on the UI thread after the call that asked for the page has returned. It runs no script and
''' draws nothing.
''' </summary>
<EngineProxy.Creates>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

''' <summary>
''' Stands for a WebBrowser as Mono.WebBrowser's IWebBrowser and INavigation. Visual Basic can declare no
''' event whose handler returns a value, as IWebBrowser.CreateNewWindow's does, so the interfaces are
''' answered here: each call goes to the Engine member of the same name, and a member that the engine
''' lacks (nothing here calls it) does nothing and gives its type's default.
''' </summary>
Public Class EngineProxy
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly Engine As Engine

    <AttributeUsage(AttributeTargets.Class)>
    Public Class Creates
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
            Return CType(New EngineProxy().GetTransparentProxy(), MarshalByRefObject)
        End Function
    End Class

    ''' <summary>A proxy of the interface, not of the context-bound WebBrowser: Mono calls a context-bound
    ''' object's members directly, not through Invoke, from a thread with no context, such as the finalizer's.</summary>
    Private Sub New()
        MyBase.New(GetType(IWebBrowser))
        Engine = New Engine(GetTransparentProxy())
    End Sub

    Public Overrides Function Invoke(ByVal message As IMessage) As IMessage
        If TypeOf message Is IConstructionCallMessage Then
            Return EnterpriseServicesHelper.CreateConstructionReturnMessage(CType(message, IConstructionCallMessage), CType(GetTransparentProxy(), MarshalByRefObject))
        End If
        Dim called As IMethodCallMessage = CType(message, IMethodCallMessage)
        Dim method As MethodInfo = GetType(Engine).GetMethod(called.MethodName, CType(called.MethodSignature, Type()))
        Dim returned As Type = CType(called.MethodBase, MethodInfo).ReturnType
        Dim result As Object = Nothing
        If method IsNot Nothing Then
            result = method.Invoke(Engine, called.Args)
        ElseIf returned.IsValueType And returned IsNot GetType(Void) Then
            result = Activator.CreateInstance(returned)
        End If
        Return New ReturnMessage(result, Nothing, 0, called.LogicalCallContext, called)
    End Function

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return True
    End Function

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

End Class

''' <summary>What a WebBrowser does, reached through its EngineProxy.</summary>
Public Class Engine

    Private Shared ReadOnly Cookies As New CookieContainer
    Private ReadOnly Proxy As Object
    Private Host As Windows.Forms.Control
    Private Page As Node
    Private Loading As Boolean

    Public Event LoadStarted As LoadStartedEventHandler
    Public Event LoadCommited As LoadCommitedEventHandler
    Public Event LoadFinished As LoadFinishedEventHandler

    Friend Sub New(ByVal proxy As Object)
        Me.Proxy = proxy
    End Sub

    Public Function Load(ByVal handle As IntPtr, ByVal width As Integer, ByVal height As Integer) As Boolean
        Host = Windows.Forms.Control.FromHandle(handle)
        Return True
    End Function

    Public ReadOnly Property Document As IDocument
        Get
            Return Page
        End Get
    End Property

    Public ReadOnly Property Navigation As INavigation
        Get
            Return CType(Proxy, INavigation)
        End Get
    End Property

    Public Sub Go(ByVal url As String)
        Open(url, Nothing)
    End Sub

    ''' <summary>A reload while a page is on its way is that load.</summary>
    Public Sub Reload(ByVal [option] As ReloadOption)
        If Not Loading And Page IsNot Nothing Then Open(Page.Url, Nothing)
    End Sub

    ''' <summary>Asks for the page (posting the form data when there is any) once the caller has returned.</summary>
    Friend Sub Open(ByVal url As String, ByVal postData As String)
        Loading = True
        Host.BeginInvoke(New Action(Sub() Fetch(url, postData)))
    End Sub

    Private Sub Fetch(ByVal url As String, ByVal postData As String)
        RaiseEvent LoadStarted(Me, New LoadStartedEventArgs(url, ""))
        Dim source As String
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.CookieContainer = Cookies
            If postData IsNot Nothing Then
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                Using writer As New StreamWriter(request.GetRequestStream())
                    writer.Write(postData)
                End Using
            End If
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                source = reader.ReadToEnd()
                url = response.ResponseUri.ToString()
            End Using
        Catch ex As WebException
            source = "<html><body>" & WebUtility.HtmlEncode(ex.Message) & "</body></html>"
        End Try
        Page = New Node(Me, url, source)
        Loading = False
        RaiseEvent LoadCommited(Me, New LoadCommitedEventArgs(url))
        RaiseEvent LoadFinished(Me, New LoadFinishedEventArgs(url))
    End Sub

End Class
