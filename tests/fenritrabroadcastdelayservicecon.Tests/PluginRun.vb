Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the plugin as its users do: the host stand-in starts it and takes key lines, and a
''' listener on 127.0.0.1:5002 stands for the delay unit.
''' </summary>
Public Class PluginRun
    Implements IDisposable

    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Messages As New BlockingCollection(Of JObject)
    Public ReadOnly Errors As New BlockingCollection(Of String)
    Private ReadOnly unit As New TcpListener(IPAddress.Loopback, 5002)
    Private ReadOnly host As Process
    Private link As TcpClient
    Private linkReader As StreamReader

    Public Sub New()
        unit.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        unit.Start()
        Dim start As New ProcessStartInfo(Path.Combine(Folder, "StreamDeckHost.exe"), "fenritrabroadcastdelayservicecon.exe") With {
            .UseShellExecute = False, .WorkingDirectory = Folder,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Mono writes the plugin's debug output to standard error, which it shares with the host.
        start.EnvironmentVariables("MONO_TRACE_LISTENER") = "Console.Error"
        host = Process.Start(start)
        AddHandler host.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Messages.Add(JObject.Parse(e.Data))
        AddHandler host.ErrorDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Errors.Add(e.Data)
        host.BeginOutputReadLine()
        host.BeginErrorReadLine()
    End Sub

    ''' <summary>A line for the host: `EVENT ACTION CONTEXT [SETTINGS-JSON]` or a whole message.</summary>
    Public Sub Send(line As String)
        host.StandardInput.WriteLine(line)
        host.StandardInput.Flush()
    End Sub

    ''' <summary>Waits for the plugin's link to the unit.</summary>
    Public Sub AcceptUnitLink()
        Dim accepting = unit.AcceptTcpClientAsync()
        Assert.True(accepting.Wait(10000), "the plugin did not connect to the unit")
        link = accepting.Result
        linkReader = New StreamReader(link.GetStream())
        link.ReceiveTimeout = 10000
    End Sub

    Public Sub DropUnitLink()
        link.Close()
    End Sub

    ''' <summary>Reads the lines the plugin sends the unit until one holds text, and returns them less the blank ones.</summary>
    Public Function UnitLinesUntil(text As String) As List(Of String)
        Dim lines As New List(Of String)
        Do
            Dim line = linkReader.ReadLine()
            Assert.NotNull(line)
            If line <> "" Then lines.Add(line)
            If line.Contains(text) Then Return lines
        Loop
    End Function

    Public Sub UnitSays(line As String)
        Dim bytes = Text.Encoding.ASCII.GetBytes(line & vbCrLf)
        link.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>The next message the plugin sends the host for a context and event.</summary>
    Public Function NextMessage(context As String, eventName As String) As JObject
        Dim message As JObject = Nothing
        Do
            Assert.True(Messages.TryTake(message, 10000), $"no {eventName} for {context}")
        Loop Until message.Value(Of String)("context") = context AndAlso message.Value(Of String)("event") = eventName
        Return message
    End Function

    Public Function NextError(text As String) As String
        Dim line As String = Nothing
        Do
            Assert.True(Errors.TryTake(line, 10000), $"nothing on standard error with {text}")
            Assert.DoesNotContain("Exception", line)
        Loop Until line.Contains(text)
        Return line
    End Function

    ''' <summary>The colour at a point of a setImage message's PNG.</summary>
    Public Shared Function Pixel(setImage As JObject, x As Integer, y As Integer) As Drawing.Color
        Dim uri = setImage("payload").Value(Of String)("image")
        Dim png = Convert.FromBase64String(uri.Substring(uri.IndexOf(",") + 1))
        Using image As New Drawing.Bitmap(New MemoryStream(png))
            Return image.GetPixel(x, y)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        host.StandardInput.Close()
        If Not host.WaitForExit(15000) Then host.Kill()
        link?.Close()
        unit.Stop()
    End Sub
End Class
