' Stand-in for the broadcast delay unit (a device not to be had here): it speaks the unit's text
' line protocol on 127.0.0.1 port 5002 (or the port given) and keeps each unit's delay in memory.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module DelayUnit
    Private ReadOnly units As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly subscribers As New Dictionary(Of String, List(Of StreamWriter))
    Private ticker As Timer

    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 5002))
        listener.Start()
        ticker = New Timer(AddressOf Tick, Nothing, 1000, 1000)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim serving As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            serving.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
        Try
            Dim reader As New StreamReader(client.GetStream())
            Dim line = reader.ReadLine()
            While line IsNot Nothing
                Console.WriteLine(line)
                SyncLock units
                    Answer(line.Trim(), writer)
                End SyncLock
                line = reader.ReadLine()
            End While
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
        End Try
        SyncLock units
            For Each list In subscribers.Values
                list.Remove(writer)
            Next
        End SyncLock
        client.Close()
    End Sub

    ''' <summary>
    ''' GET DELAY_n.F, SET DELAY_n.F=V and SUB DELAY_n.F; LOGIN and blank lines need no answer.
    ''' </summary>
    Private Sub Answer(line As String, writer As StreamWriter)
        Dim words = line.Split(" "c)
        If words.Length < 2 OrElse Not words(1).StartsWith("DELAY_") Then Return
        Dim id = words(1).Substring(6, 1)
        Dim field = words(1).Substring(8)
        Dim unit = GetUnit(id)
        Select Case words(0)
            Case "GET"
                Dim value As String = Nothing
                unit.TryGetValue(If(field = "DELAYSTATUS", "DELAYSTATE", field), value)
                writer.WriteLine($"DELAY_{id}.{field}={value}")
            Case "SUB"
                If Not subscribers(id).Contains(writer) Then subscribers(id).Add(writer)
            Case "SET"
                Dim before = Report(id)
                Dim pair = field.Split("="c)
                Select Case If(pair(0) = "DELAYCONTROL", pair(1), "")
                    Case "" : unit(pair(0)) = pair(1)
                    Case "BUILD" : unit("DELAYSTATE") = "BUILDING"
                    Case "EXIT" : unit("DELAYSTATE") = "EXITING"
                    Case "DUMP" : unit("DELAYTIME") = Math.Max(CInt(unit("DELAYTIME")) - 5000, 0)
                    Case "DUMPALL" : unit("DELAYTIME") = 0
                End Select
                Settle(unit)
                If Report(id) <> before Then Notify(id)
        End Select
    End Sub

    ''' <summary>
    ''' Once a second a building unit gains 1000 ms up to its size and an exiting one loses 1000 ms
    ''' down to 0; their subscribers are told.
    ''' </summary>
    Private Sub Tick(state As Object)
        SyncLock units
            For Each id In units.Keys
                Dim unit = units(id)
                Dim time = CInt(unit("DELAYTIME"))
                If unit("DELAYSTATE") = "BUILDING" Then
                    time = Math.Min(time + 1000, CInt(unit("DELAYSIZE")))
                    If time = CInt(unit("DELAYSIZE")) Then unit("DELAYSTATE") = "IN_DELAY"
                ElseIf unit("DELAYSTATE") = "EXITING" Then
                    time = Math.Max(time - 1000, 0)
                    If time = 0 Then unit("DELAYSTATE") = "IDLE"
                Else
                    Continue For
                End If
                unit("DELAYTIME") = time
                Settle(unit)
                Notify(id)
            Next
        End SyncLock
    End Sub

    Private Function GetUnit(id As String) As Dictionary(Of String, String)
        If Not units.ContainsKey(id) Then
            units(id) = New Dictionary(Of String, String) From {
                {"DELAYSIZE", "10000"}, {"DELAYTIME", "0"}, {"DELAYSTATE", "IDLE"}, {"DELAYSAFE", "FALSE"}}
            subscribers(id) = New List(Of StreamWriter)
        End If
        Return units(id)
    End Function

    Private Sub Settle(unit As Dictionary(Of String, String))
        unit("DELAYSAFE") = If(CInt(unit("DELAYTIME")) >= 5000, "TRUE", "FALSE")
    End Sub

    Private Function Report(id As String) As String
        Dim unit = units(id)
        Return $"DELAY_{id}.DELAYSTATE={unit("DELAYSTATE")}{vbCrLf}DELAY_{id}.DELAYTIME={unit("DELAYTIME")}{vbCrLf}DELAY_{id}.DELAYSAFE={unit("DELAYSAFE")}{vbCrLf}"
    End Function

    Private Sub Notify(id As String)
        For Each writer In subscribers(id).ToArray()
            Try
                writer.Write(Report(id))
            Catch ex As Exception
                subscribers(id).Remove(writer)
            End Try
        Next
    End Sub
End Module
