' Stand-in for the Stream Deck app (not to be had here): it starts the plugin as the app does,
' sends it one event for each line of standard input and prints every message the plugin sends.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports WebSocketSharp
Imports WebSocketSharp.Server

Public Class PluginSocket
    Inherits WebSocketBehavior

    Public Shared Current As PluginSocket
    Public Shared ReadOnly Registered As New ManualResetEvent(False)

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        Console.WriteLine(e.Data)
        Current = Me
        Registered.Set()
    End Sub

    Public Sub Post(message As String)
        Send(message)
    End Sub

    Public Sub Quit()
        Sessions.CloseSession(ID)
    End Sub
End Class

Module StreamDeckHost
    ''' <summary>
    ''' Usage: StreamDeckHost PLUGIN.exe; then lines of `EVENT ACTION CONTEXT [SETTINGS-JSON]`, or
    ''' whole JSON messages, on standard input.
    ''' </summary>
    Sub Main(args As String())
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim server As New WebSocketServer(IPAddress.Loopback, port, False)
        server.AddWebSocketService(Of PluginSocket)("/")
        server.Start()

        Dim exe = Path.GetFullPath(args(0))
        Dim info = "{\""application\"":{\""platform\"":\""windows\"",\""version\"":\""4.1\""}}"
        Dim arguments = $"-port {port} -pluginUUID {Guid.NewGuid():N} -registerEvent registerPlugin -info ""{info}"""
        Console.Error.WriteLine($"starting {exe} {arguments}")
        Dim plugin = Process.Start(New ProcessStartInfo(exe, arguments) With {
            .UseShellExecute = False, .WorkingDirectory = Path.GetDirectoryName(exe)})
        While Not PluginSocket.Registered.WaitOne(100)
            If plugin.HasExited Then Return
        End While

        Dim line = Console.ReadLine()
        While line IsNot Nothing
            If line.StartsWith("{") Then
                PluginSocket.Current.Post(line)
            ElseIf line.Trim() <> "" Then
                Dim parts = line.Split(New Char() {" "c}, 4, StringSplitOptions.RemoveEmptyEntries)
                Dim settings = If(parts.Length > 3, parts(3), "{}")
                PluginSocket.Current.Post($"{{""action"":""{parts(1)}"",""event"":""{parts(0)}"",""context"":""{parts(2)}"",""device"":""device1"",""payload"":{{""settings"":{settings},""coordinates"":{{""column"":0,""row"":0}},""isInMultiAction"":false}}}}")
            End If
            line = Console.ReadLine()
        End While
        PluginSocket.Current.Quit()
        plugin.WaitForExit()
        server.Stop()
    End Sub
End Module
