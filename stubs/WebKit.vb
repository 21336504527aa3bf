' Stand-in for the browser engine that Mono's WebBrowser lacks here (loaded as assembly mono-webkit with
' MONO_BROWSER_ENGINE=webkit). It fetches pages (http and file) and keeps their text, runs no script, and
' answers each call of Mono.WebBrowser's interfaces by its method name; any other call answers its default.
' Each line typed on standard input is followed as a click on a link with that target.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Mono.WebBrowser

Namespace Mono.WebKit
    <Engine>
    Public Class WebBrowser
        Inherits ContextBoundObject

        Friend Shared ReadOnly Browsers As New List(Of Engine)
        Private Shared typing As Thread

        ' Follows a link with this target in the newest open browser (a dialog's while it is open).
        Public Shared Sub Click(target As String)
            Dim browser As Engine = Nothing
            SyncLock Browsers
                For Each b As Engine In Browsers
                    Dim form As Form = b.Control.FindForm()
                    If form IsNot Nothing AndAlso form.Visible Then browser = b
                Next
            End SyncLock
            If browser Is Nothing Then Return
            If browser.Control.InvokeRequired Then
                browser.Control.BeginInvoke(New Action(Of String)(AddressOf browser.Follow), target)
            Else
                browser.Follow(target)
            End If
        End Sub

        Friend Shared Sub StartTyping()
            If typing IsNot Nothing Then Return
            typing = New Thread(Sub()
                                    Dim line As String = Console.ReadLine()
                                    While line IsNot Nothing
                                        Click(line.Trim())
                                        line = Console.ReadLine()
                                    End While
                                End Sub)
            typing.IsBackground = True
            typing.Start()
        End Sub
    End Class

    Friend Class EngineAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Dim engine As New Engine()
            engine.Proxy = New Part(engine, "browser", serverType).GetTransparentProxy()
            Return CType(engine.Proxy, MarshalByRefObject)
        End Function
    End Class

    ' One browser: its page, its events and the control it draws in.
    Friend Class Engine
        Public Control As System.Windows.Forms.WebBrowser
        Public Url As String
        Public Page As String
        Public Proxy As Object
        Private ReadOnly handlers As New Dictionary(Of String, [Delegate])

        Public Sub Handle(name As String, handler As [Delegate], add As Boolean)
            Dim current As [Delegate] = Nothing
            handlers.TryGetValue(name, current)
            handlers(name) = If(add, [Delegate].Combine(current, handler), [Delegate].Remove(current, handler))
        End Sub

        Private Sub Raise(name As String, e As EventArgs)
            Dim handler As [Delegate] = Nothing
            If handlers.TryGetValue(name, handler) AndAlso handler IsNot Nothing Then handler.DynamicInvoke(Proxy, e)
        End Sub

        Public Sub Follow(target As String)
            Try
                Go(target)
            Catch ex As System.Exception
                Console.Error.WriteLine(ex)
            End Try
        End Sub

        Public Sub Go(target As String)
            target = target.Replace("\"c, "/"c)
            Dim address As Uri = If(Url Is Nothing, New Uri(target), New Uri(New Uri(Url), target))
            If Control Is Nothing Then
                Dim started As New LoadStartedEventArgs(address.ToString(), "")
                Raise("LoadStarted", started)
                If started.Cancel Then Return
            Else
                Dim navigating As New WebBrowserNavigatingEventArgs(address, "")
                GetType(System.Windows.Forms.WebBrowser).GetMethod("OnNavigating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Control, New Object() {navigating})
                If navigating.Cancel Then Return
            End If
            Dim text As String
            Try
                If address.IsFile Then
                    text = File.ReadAllText(address.LocalPath)
                Else
                    text = New WebClient() With {.Encoding = Encoding.UTF8}.DownloadString(address)
                End If
            Catch ex As System.Exception
                Console.Error.WriteLine("not loaded: " & address.ToString() & ": " & ex.Message)
                Return
            End Try
            Url = address.ToString()
            Page = text
            Announce()
        End Sub

        Public Sub Announce()
            If Url Is Nothing Then Return
            Raise("LoadCommited", New LoadCommitedEventArgs(Url))
            Raise("LoadFinished", New LoadFinishedEventArgs(Url))
            Raise("StatusChanged", New StatusChangedEventArgs(Url, 0))
        End Sub

        ' Where the text inside the element with this id starts and how long it is, or Nothing.
        Public Function Inner(id As String) As Tuple(Of Integer, Integer)
            If Page Is Nothing Then Return Nothing
            ' Unlike a browser's DOM, an element is found here by the first literal id="..." text
            ' in the page. Its inner HTML is taken as the text from the next ">" up to the next
            ' "</", so an element with nested tags, with other quoting, or with the id in plain
            ' text is cut short or missed.
            Dim at As Integer = Page.IndexOf("id=""" & id & """")
            If at < 0 Then Return Nothing
            Dim start As Integer = Page.IndexOf(">"c, at) + 1
            Dim finish As Integer = Page.IndexOf("</", start)
            Return Tuple.Create(start, finish - start)
        End Function
    End Class

    ' The browser, its navigation, its document or one element, answering by method name.
    Friend Class Part
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly engine As Engine
        Private ReadOnly kind As String

        Public Sub New(engine As Engine, kind As String, Optional type As Type = Nothing)
            MyBase.New(If(type, GetType(MarshalByRefObject)))
            Me.engine = engine
            Me.kind = kind
        End Sub

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return True
        End Function

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(CType(msg, IConstructionCallMessage), CType(engine.Proxy, MarshalByRefObject))
            End If
            Dim message As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Dim result As Object = Answer(message.MethodName, message.InArgs)
            Dim returns As Type = CType(message.MethodBase, MethodInfo).ReturnType
            If result Is Nothing AndAlso returns.IsValueType AndAlso returns IsNot GetType(Void) Then result = Activator.CreateInstance(returns)
            Return New ReturnMessage(result, Nothing, 0, message.LogicalCallContext, message)
        End Function

        Private Function Answer(name As String, args As Object()) As Object
            Select Case kind & "." & name
                Case "browser.Load"
                    engine.Control = CType(System.Windows.Forms.Control.FromHandle(CType(args(0), IntPtr)), System.Windows.Forms.WebBrowser)
                    SyncLock WebBrowser.Browsers
                        WebBrowser.Browsers.Add(engine)
                    End SyncLock
                    WebBrowser.StartTyping()
                    Return True
                Case "browser.Shutdown"
                    SyncLock WebBrowser.Browsers
                        WebBrowser.Browsers.Remove(engine)
                    End SyncLock
                Case "browser.get_Initialized"
                    Return True
                Case "browser.get_Navigation"
                    Return New Part(engine, "navigation").GetTransparentProxy()
                Case "browser.get_Document"
                    If engine.Page IsNot Nothing Then Return New Part(engine, "document").GetTransparentProxy()
                Case "navigation.Go"
                    If TypeOf args(0) Is String Then engine.Go(CStr(args(0)))
                Case "navigation.Reload"
                    ' Reload here only raises the load events again for the kept text and fetches
                    ' nothing, whereas a real engine loads the page anew.
                    engine.Announce()
                Case "document.get_Url"
                    Return engine.Url
                Case "document.GetElementById"
                    If engine.Inner(CStr(args(0))) IsNot Nothing Then Return New Part(engine, "element:" & CStr(args(0))).GetTransparentProxy()
                Case "document.InvokeScript"
                    ' InvokeScript here only prints "script: " and the script on standard output
                    ' and returns an empty string, where a real engine would run the script and
                    ' return its result.
                    Console.WriteLine("script: " & CStr(args(0)))
                    Return ""
            End Select
            If kind.StartsWith("element:") AndAlso name.EndsWith("_InnerHTML") Then
                Dim part As Tuple(Of Integer, Integer) = engine.Inner(kind.Substring(8))
                If part Is Nothing Then Return Nothing
                If name = "get_InnerHTML" Then Return engine.Page.Substring(part.Item1, part.Item2)
                engine.Page = engine.Page.Remove(part.Item1, part.Item2).Insert(part.Item1, CStr(args(0)))
            ElseIf kind = "browser" AndAlso (name.StartsWith("add_") OrElse name.StartsWith("remove_")) Then
                engine.Handle(name.Substring(name.IndexOf("_"c) + 1), CType(args(0), [Delegate]), name.StartsWith("add_"))
            End If
            Return Nothing
        End Function
    End Class
End Namespace
