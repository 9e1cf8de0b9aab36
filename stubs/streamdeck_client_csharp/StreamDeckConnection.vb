' Stand-in for the streamdeck-client-csharp package (not served here): the plugin's end of the
' Stream Deck app's WebSocket, with only the members the plugin calls.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Enum SDKTarget
    HardwareAndSoftware = 0
    HardwareOnly = 1
    SoftwareOnly = 2
End Enum

Public Class StreamDeckPayload
    Public Property Settings As JObject
    Public Property Application As String
End Class

Public Class StreamDeckEvent
    Public Property Action As String
    Public Property Context As String
    Public Property Payload As StreamDeckPayload
End Class

Public Class StreamDeckEventReceivedEventArgs
    Inherits EventArgs
    Public Property [Event] As StreamDeckEvent
End Class

Public Class StreamDeckConnection
    Private ReadOnly port As Integer
    Private ReadOnly uuid As String
    Private ReadOnly registerEvent As String
    Private ReadOnly socket As New ClientWebSocket()
    Private ReadOnly sending As New SemaphoreSlim(1)

    Public Event OnConnected As EventHandler(Of EventArgs)
    Public Event OnDisconnected As EventHandler(Of EventArgs)
    Public Event OnKeyDown As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnKeyUp As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnWillAppear As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnWillDisappear As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnDidReceiveSettings As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnDidReceiveGlobalSettings As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnPropertyInspectorDidAppear As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnPropertyInspectorDidDisappear As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnApplicationDidLaunch As EventHandler(Of StreamDeckEventReceivedEventArgs)
    Public Event OnApplicationDidTerminate As EventHandler(Of StreamDeckEventReceivedEventArgs)

    Public Sub New(port As Integer, uuid As String, registerEvent As String)
        Me.port = port
        Me.uuid = uuid
        Me.registerEvent = registerEvent
    End Sub

    ''' <summary>
    ''' Connects and reads in the background and returns at once.
    ''' </summary>
    Public Sub Run()
        Task.Run(AddressOf RunAsync)
    End Sub

    Private Async Function RunAsync() As Task
        Try
            Await socket.ConnectAsync(New Uri($"ws://127.0.0.1:{port}"), CancellationToken.None)
            Await SendAsync(New JObject From {{"event", registerEvent}, {"uuid", uuid}})
            RaiseEvent OnConnected(Me, EventArgs.Empty)
            Dim buffer(65535) As Byte
            Dim message As New MemoryStream()
            Do
                Dim result = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                If result.MessageType = WebSocketMessageType.Close Then
                    Await socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
                    Exit Do
                End If
                message.Write(buffer, 0, result.Count)
                If result.EndOfMessage Then
                    Dispatch(Encoding.UTF8.GetString(message.ToArray()))
                    message.SetLength(0)
                End If
            Loop
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
        RaiseEvent OnDisconnected(Me, EventArgs.Empty)
    End Function

    Private Sub Dispatch(text As String)
        Try
            Dim message = JObject.Parse(text)
            Dim args As New StreamDeckEventReceivedEventArgs With {.Event = New StreamDeckEvent With {
                .Action = message.Value(Of String)("action"),
                .Context = message.Value(Of String)("context"),
                .Payload = New StreamDeckPayload With {
                    .Settings = TryCast(message.SelectToken("payload.settings"), JObject),
                    .Application = message.SelectToken("payload.application")?.ToString()}}}
            ' Only these ten events are raised. Any other event, such as sendToPlugin,
            ' titleParametersDidChange or deviceDidConnect, is dropped here, whereas the package
            ' has events of its own for them.
            Select Case message.Value(Of String)("event")
                Case "keyDown" : RaiseEvent OnKeyDown(Me, args)
                Case "keyUp" : RaiseEvent OnKeyUp(Me, args)
                Case "willAppear" : RaiseEvent OnWillAppear(Me, args)
                Case "willDisappear" : RaiseEvent OnWillDisappear(Me, args)
                Case "didReceiveSettings" : RaiseEvent OnDidReceiveSettings(Me, args)
                Case "didReceiveGlobalSettings" : RaiseEvent OnDidReceiveGlobalSettings(Me, args)
                Case "propertyInspectorDidAppear" : RaiseEvent OnPropertyInspectorDidAppear(Me, args)
                Case "propertyInspectorDidDisappear" : RaiseEvent OnPropertyInspectorDidDisappear(Me, args)
                Case "applicationDidLaunch" : RaiseEvent OnApplicationDidLaunch(Me, args)
                Case "applicationDidTerminate" : RaiseEvent OnApplicationDidTerminate(Me, args)
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        End Try
    End Sub

    Public Function SetTitleAsync(title As String, context As String, target As SDKTarget) As Task
        Return SendAsync(New JObject From {{"event", "setTitle"}, {"context", context},
                                           {"payload", New JObject From {{"title", title}, {"target", CInt(target)}}}})
    End Function

    Public Function SetImageAsync(image As Image, context As String, target As SDKTarget) As Task
        Dim png As New MemoryStream()
        image.Save(png, ImageFormat.Png)
        Dim uri = "data:image/png;base64," & Convert.ToBase64String(png.ToArray())
        Return SendAsync(New JObject From {{"event", "setImage"}, {"context", context},
                                           {"payload", New JObject From {{"image", uri}, {"target", CInt(target)}}}})
    End Function

    ''' <summary>
    ''' Callers on several threads share the socket, so one message goes out at a time.
    ''' </summary>
    Private Async Function SendAsync(message As JObject) As Task
        Dim bytes = Encoding.UTF8.GetBytes(message.ToString(Formatting.None))
        Await sending.WaitAsync()
        Try
            Await socket.SendAsync(New ArraySegment(Of Byte)(bytes), WebSocketMessageType.Text, True, CancellationToken.None)
        Finally
            sending.Release()
        End Try
    End Function
End Class
