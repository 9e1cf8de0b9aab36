Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' The text link to the delay unit. Connect returns at once and connects and reads in the
''' background; each read is handed on through DataReceived.
''' </summary>
Public Class TCPConnection
    Private ReadOnly host As String
    Private ReadOnly port As Integer
    Private client As TcpClient
    Private ended As Integer

    Public Event Connected(sender As TCPConnection)
    Public Event Disconnected(sender As TCPConnection)
    Public Event SockError(message As String)
    Public Event DataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)

    Public Sub New(host As String, port As Integer)
        Me.host = host
        Me.port = port
    End Sub

    Public Sub Connect()
        client = New TcpClient()
        Task.Run(AddressOf Receive)
    End Sub

    ''' <summary>
    ''' Closes quietly: no event is raised for a link that the plugin ends itself.
    ''' </summary>
    Public Sub Disconnect()
        EndOnce()
        client.Close()
    End Sub

    ''' <summary>
    ''' Sends nothing while the link is not up.
    ''' </summary>
    Public Sub SendData(data As String)
        Dim bytes = Encoding.ASCII.GetBytes(data)
        Try
            SyncLock Me
                If client.Connected Then client.GetStream().Write(bytes, 0, bytes.Length)
            End SyncLock
        Catch ex As Exception
            Fail(ex.Message)
        End Try
    End Sub

    Private Sub Receive()
        Dim buffer(4095) As Byte
        Try
            client.Connect(host, port)
            RaiseEvent Connected(Me)
            Dim stream = client.GetStream()
            Dim count = stream.Read(buffer, 0, buffer.Length)
            While count > 0
                Try
                    RaiseEvent DataReceived(Me, Encoding.ASCII.GetString(buffer, 0, count), count)
                Catch ex As Exception
                    ' A handler's fault is not the link's: it is reported and the next read goes on.
                    Console.Error.WriteLine(ex)
                End Try
                count = stream.Read(buffer, 0, buffer.Length)
            End While
            If EndOnce() Then
                client.Close()
                RaiseEvent Disconnected(Me)
            End If
        Catch ex As Exception
            Fail(ex.Message)
        End Try
    End Sub

    Private Sub Fail(message As String)
        If EndOnce() Then
            client.Close()
            RaiseEvent SockError(message)
        End If
    End Sub

    ''' <summary>
    ''' True only for the first of a failure, the unit's close and Disconnect, so each link ends once.
    ''' </summary>
    Private Function EndOnce() As Boolean
        Return Interlocked.Exchange(ended, 1) = 0
    End Function
End Class
