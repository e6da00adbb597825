' The plain stand-in for the browser engine (a renderer), which this machine lacks. Mono's
' WebBrowser loads it from the application folder when MONO_BROWSER_ENGINE=webkit is set and
' creates Mono.WebKit.WebBrowser as its IWebBrowser. It draws nothing: its document's root
' element keeps the HTML set as its OuterHTML and gives it back, Load succeeds, its navigation
' is there, and every other member does nothing. Visual Basic cannot declare IWebBrowser's
' CreateNewWindow event (its delegate returns a value), so the engine and its document answer
' their interfaces through a proxy.
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>The engine behind one WebBrowser control; creating it gives its proxy.</summary>
<Engine>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

<AttributeUsage(AttributeTargets.Class)>
Public Class EngineAttribute
    Inherits ProxyAttribute

    Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
        Return CType(New Engine(GetType(IWebBrowser)).GetTransparentProxy(), MarshalByRefObject)
    End Function
End Class

''' <summary>Answers the members the control calls; any other gives its type's default.</summary>
Public Class Engine
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly served As Type
    Private ReadOnly document As Object, navigation As Object
    Private outerHTML As String = ""

    Sub New(ByVal served As Type)
        MyBase.New(GetType(MarshalByRefObject))
        Me.served = served
        If served Is GetType(IWebBrowser) Then
            document = New Engine(GetType(IDocument)).GetTransparentProxy()
            navigation = New Engine(GetType(INavigation)).GetTransparentProxy()
        End If
    End Sub

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        If TypeOf msg Is IConstructionCallMessage Then
            Return Services.EnterpriseServicesHelper.CreateConstructionReturnMessage(CType(msg, IConstructionCallMessage), CType(GetTransparentProxy(), MarshalByRefObject))
        End If
        Dim c As IMethodCallMessage = CType(msg, IMethodCallMessage)
        Dim returns As Type = CType(c.MethodBase, MethodInfo).ReturnType
        Dim result As Object = If(returns.IsValueType AndAlso returns IsNot GetType(Void), Activator.CreateInstance(returns), Nothing)
        Select Case c.MethodName
            Case "Load", "get_Initialized" : result = True
            Case "get_Document" : result = document
            Case "get_Navigation" : result = navigation
            Case "get_DocumentElement" : result = GetTransparentProxy()
            Case "get_OuterHTML" : result = outerHTML
            Case "set_OuterHTML" : outerHTML = CStr(c.GetArg(0))
        End Select
        Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
    End Function

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return fromType.IsAssignableFrom(served) OrElse (served Is GetType(IDocument) AndAlso fromType Is GetType(IElement))
    End Function

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName
End Class
