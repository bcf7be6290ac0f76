' Stand-in for the page engine (a renderer) of Mono's WebBrowser control, which Debian does not package.
' It renders nothing: Navigation.Go(url) fetches the page with WebClient (so HTTPS checks the server's
' certificate), raises LoadFinished, which sets the control's ReadyState to Complete, and Document.Body.InnerHTML
' answers the fetched text. Every other call answers the engine itself where it asks for an interface,
' else its type's default.
' Visual Basic cannot declare IWebBrowser's CreateNewWindow event (its delegate returns a value), so the
' engine is a proxy that answers the interface's calls by name: New WebBrowser hands out an Engine.

<Engine>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

<AttributeUsage(AttributeTargets.Class)>
Public Class EngineAttribute
    Inherits ProxyAttribute

    Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
        Return New Engine(serverType).GetTransparentProxy()
    End Function

End Class

Public Class Engine
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private Html As String = ""
    Private LoadFinished As LoadFinishedEventHandler

    Public Sub New(ByVal serverType As Type)
        MyBase.New(serverType)
    End Sub

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    ' The engine stands for IWebBrowser and every DOM interface that it hands out.
    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return True
    End Function

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        If TypeOf msg Is IConstructionCallMessage Then
            Return EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
        End If

        Dim CallMsg As IMethodCallMessage = msg
        Dim ReturnType As Type = CType(CallMsg.MethodBase, Reflection.MethodInfo).ReturnType
        Dim Result As Object = Nothing

        Select Case CallMsg.MethodName
            Case "Load"
                Result = True
            Case "add_LoadFinished"
                LoadFinished = CallMsg.Args(0)
                ' The control shuts its engine down from its finalizer, when no proxy can answer any more.
                GC.SuppressFinalize(LoadFinished.Target)
            Case "Go"
                Using Client As New WebClient
                    Html = Client.DownloadString(CStr(CallMsg.Args(0)))
                End Using
                LoadFinished(GetTransparentProxy(), New LoadFinishedEventArgs(CallMsg.Args(0)))
            Case "get_InnerHTML"
                Result = Html
            Case Else
                If ReturnType.IsInterface Then
                    Result = GetTransparentProxy()
                ElseIf ReturnType.IsValueType AndAlso ReturnType IsNot GetType(Void) Then
                    Result = Activator.CreateInstance(ReturnType)
                End If
        End Select

        Return New ReturnMessage(Result, Nothing, 0, CallMsg.LogicalCallContext, CallMsg)
    End Function

End Class
