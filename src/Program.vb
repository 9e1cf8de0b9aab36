Imports System.Drawing
Imports System.Threading
Imports CommandLine
Imports Newtonsoft.Json.Linq
Imports streamdeck_client_csharp
Imports [Option] = CommandLine.OptionAttribute

Public Class Program
    ''' <summary>
    ''' Stream Deck link created in RunPlugin; bdstcpDataReceived passes this field to the Update
    ''' methods, which take it as a parameter.
    ''' </summary>
    Public Shared connection As streamdeck_client_csharp.StreamDeckConnection
    ''' <summary>
    ''' Contexts of keys that show the delay time, each mapped to its settings; filled when a key
    ''' appears, and read by UpdateDelayTime and UpdateDelaySize.
    ''' </summary>
    Public Shared delaytime As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Contexts of keys that show the unit's status, drawn by UpdateDelayStatus.
    ''' </summary>
    Public Shared delaystate As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Contexts of keys that show the safe indicator, drawn by UpdateDelayStatus and UpdateImage.
    ''' </summary>
    Public Shared delaysafe As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Contexts of build keys; UpdateBuild points each entry at the key's settings object and
    ''' toggles selectedValue in it.
    ''' </summary>
    Public Shared delaybuild As Dictionary(Of String, JObject)
    ''' <summary>
    ''' Contexts of exit keys, handled by UpdateExit in the same way as the build keys.
    ''' </summary>
    Public Shared delayexit As Dictionary(Of String, JObject)

    ''' <summary>
    ''' Latest settings of every visible key of any action, by context; its delayunitid decides
    ''' which server unit a key talks to, and the entry is removed when the key disappears.
    ''' </summary>
    Public Shared settings As Dictionary(Of String, JObject)

    Public bdstcpthread As Threading.Thread
    ''' <summary>
    ''' Current TCP link; Startbdstcp replaces it with a new object rather than reconnecting the old
    ''' one.
    ''' </summary>
    Public Shared bdstcp As TCPConnection

    ''' <summary>
    ''' A socket error schedules a full rebuild of the link three seconds later instead of retrying
    ''' at once.
    ''' </summary>
    Public Shared Sub bdstcpSocketError(sender As String)
        Execute(AddressOf Startbdstcp, 3000)
    End Sub

    ''' <summary>
    ''' Disconnects and drops any previous link before building a new one, so the Send methods
    ''' always target the newest connection. Connect comes last, so all four handlers are attached
    ''' before any event can fire.
    ''' </summary>
    Public Shared Sub Startbdstcp()
        If bdstcp IsNot Nothing Then
            bdstcp.Disconnect()
            bdstcp = Nothing
        End If
        bdstcp = New TCPConnection("127.0.0.1", 5002)
        AddHandler bdstcp.Connected, AddressOf bdstcpConnected
        AddHandler bdstcp.Disconnected, AddressOf bdstcpDisconnected
        AddHandler bdstcp.SockError, AddressOf bdstcpSocketError
        AddHandler bdstcp.DataReceived, AddressOf bdstcpDataReceived
        bdstcp.Connect()
    End Sub

    Public Shared Sub bdstcpConnected(sender As TCPConnection)
        bdstcp.SendData(vbCrLf & "LOGIN" & vbCrLf)
        ' Every captured key is queried again, so a new link gets the keys' subscriptions back.
        GetDelayUpdate()
    End Sub

    ''' <summary>
    ''' Disconnection takes the same three-second restart path as a socket error; Execute isn't
    ''' awaited, so this handler returns immediately.
    ''' </summary>
    Public Shared Sub bdstcpDisconnected(sender As TCPConnection)
        Execute(AddressOf Startbdstcp, 3000)
    End Sub

    ''' <summary>
    ''' Entry point: normalises the launch arguments and hands the parsed Options to RunPlugin,
    ''' which blocks until the Stream Deck connection closes.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main(args As String())
        Dim parser As Parser

        ' Doubles a single leading dash, so -port becomes --port and matches the long option names
        ' declared in Options; arguments that already start with -- or have no dash are left as
        ' they are.
        For i = 0 To args.Length - 1
            If args(i).StartsWith("-") AndAlso Not args(i).StartsWith("--") Then
                args(i) = $"-{args(i)}"
            End If
        Next

        ' Case-insensitive matching lets --pluginUUID and --pluginuuid bind alike, unknown
        ' arguments are skipped instead of failing the parse, and help and error text goes to
        ' standard error.
        parser = New Parser(Function([with])
                                [with].EnableDashDash = True
                                [with].CaseInsensitiveEnumValues = True
                                [with].CaseSensitive = False
                                [with].IgnoreUnknownArguments = True
                                [with].HelpWriter = Console.Error
                            End Function)

        ' RunPlugin runs only when all four required options were parsed; otherwise nothing is
        ' started and Main returns.
        parser.ParseArguments(Of Options)(args).WithParsed(Sub(opts) RunPlugin(opts)).WithNotParsed(Function(errs) 1)

    End Sub

    ''' <summary>
    ''' Sets up the Stream Deck connection and every handler, starts the TCP link, then blocks the
    ''' calling thread until the connection reports a disconnect.
    ''' </summary>
    Private Shared Sub RunPlugin(options As Options)
        ' These two events turn the connection's callbacks into signals that the wait at the
        ' bottom of this method can block on.
        Dim connected = New ManualResetEvent(False)
        Dim disconnected = New ManualResetEvent(False)
        connection = New streamdeck_client_csharp.StreamDeckConnection(options.Port, options.PluginUUID, options.RegisterEvent)
        AddHandler connection.OnConnected, Function(sender, args)
                                               connected.[Set]()
                                           End Function
        AddHandler connection.OnDisconnected, Function(sender, args)
                                                  disconnected.[Set]()
                                              End Function

        AddHandler connection.OnApplicationDidLaunch, Function(sender, args)
                                                          Debug.WriteLine($"App Launch: {args.[Event].Payload.Application}")
                                                      End Function

        AddHandler connection.OnApplicationDidTerminate, Function(sender, args)
                                                             Debug.WriteLine($"App Terminate: {args.[Event].Payload.Application}")
                                                         End Function

        Dim messageCounter = New Dictionary(Of String, Integer)()
        ' The dictionaries are created before Startbdstcp and before any handler is attached,
        ' because the TCP callbacks and the key handlers read them as soon as they fire.
        delaytime = New Dictionary(Of String, JObject)()
        delaystate = New Dictionary(Of String, JObject)()
        delaysafe = New Dictionary(Of String, JObject)()
        delaybuild = New Dictionary(Of String, JObject)()
        delayexit = New Dictionary(Of String, JObject)()
        Dim stashed = New List(Of String)()

        settings = New Dictionary(Of String, JObject)()

        ' If the link connects before any key has appeared, settings is still empty, so the
        ' connect handler sends only its LOGIN line and GetDelayUpdate has nothing to query.
        Startbdstcp()

        ' Presses are ignored until OnWillAppear or OnDidReceiveSettings has captured the key's
        ' settings. Build, dump, dump-all and exit send one-shot commands, while the censor and
        ' cough actions send TRUE here and FALSE on release, so they stay active only while held.
        AddHandler connection.OnKeyDown, Function(sender, args)
                                             Select Case args.[Event].Action
                                                 Case "com.gallerel.bds.build"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         SendBuildCommand(args.Event.Context)
                                                     End If
                                                 Case "com.gallerel.bds.dump"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         SendDumpCommand(args.Event.Context)
                                                     End If
                                                 Case "com.gallerel.bds.dumpall"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         SendDumpAllCommand(args.Event.Context)
                                                     End If
                                                 Case "com.gallerel.bds.exit"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         SendExitCommand(args.Event.Context)
                                                     End If
                                                 Case "com.gallerel.bds.censorpre"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         ' CStr(True) gives "True", which the Send methods
                                                         ' upper-case to TRUE.
                                                         SendCensorPreCommand(args.Event.Context, CStr(True))
                                                     End If
                                                 Case "com.gallerel.bds.censorpost"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         SendCensorPostCommand(args.Event.Context, CStr(True))
                                                     End If
                                                 Case "com.gallerel.bds.cough"
                                                     If settings.ContainsKey(args.Event.Context) = True Then
                                                         SendCoughCommand(args.Event.Context, CStr(True))
                                                     End If
                                             End Select
                                         End Function

        ' Only the three held actions react to release; the others act once, on press.
        AddHandler connection.OnKeyUp, Function(sender, args)
                                           Select Case args.[Event].Action
                                               Case "com.gallerel.bds.censorpre"
                                                   If settings.ContainsKey(args.Event.Context) = True Then
                                                       SendCensorPreCommand(args.Event.Context, CStr(False))
                                                   End If
                                               Case "com.gallerel.bds.censorpost"
                                                   If settings.ContainsKey(args.Event.Context) = True Then
                                                       SendCensorPostCommand(args.Event.Context, CStr(False))
                                                   End If
                                               Case "com.gallerel.bds.cough"
                                                   If settings.ContainsKey(args.Event.Context) = True Then
                                                       SendCoughCommand(args.Event.Context, CStr(False))
                                                   End If
                                           End Select
                                       End Function

        ' A key becoming visible stores its settings, registers its context in the dictionary for
        ' its display kind and asks the server for that unit's current values, so the key is drawn
        ' without waiting for the next change. Each registering case holds the same dictionary
        ' lock that the matching Update method takes.
        AddHandler connection.OnWillAppear, Function(sender, args)
                                                Select Case args.[Event].Action
                                                    Case "com.gallerel.bds.build"
                                                        SyncLock delaybuild
                                                            ' GetDelayUpdate reads the unit from settings, so
                                                            ' CaptureSettings has to run before it.
                                                            CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            delaybuild(args.Event.Context) = args.[Event].Payload.Settings
                                                            GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                        End SyncLock
                                                    ' Dump, dump-all and the held actions need only
                                                    ' their settings for key presses; they show no
                                                    ' server state, so nothing is queried.
                                                    Case "com.gallerel.bds.dump"
                                                        CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                    Case "com.gallerel.bds.dumpall"
                                                        CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                    Case "com.gallerel.bds.exit"
                                                        SyncLock delayexit
                                                            CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            delayexit(args.Event.Context) = args.[Event].Payload.Settings
                                                            GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                        End SyncLock
                                                    Case "com.gallerel.bds.delaytime"
                                                        SyncLock delaytime
                                                            CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            delaytime(args.Event.Context) = args.[Event].Payload.Settings
                                                            GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                        End SyncLock
                                                    Case "com.gallerel.bds.delaystate"
                                                        SyncLock delaystate
                                                            CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            delaystate(args.Event.Context) = args.[Event].Payload.Settings
                                                            GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                        End SyncLock
                                                    Case "com.gallerel.bds.delaysafe"
                                                        SyncLock delaysafe
                                                            CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            delaysafe(args.Event.Context) = args.[Event].Payload.Settings
                                                            GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                        End SyncLock
                                                    Case "com.gallerel.bds.censorpre", "com.gallerel.bds.censorpost", "com.gallerel.bds.cough"
                                                        CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                End Select
                                            End Function

        AddHandler connection.OnDidReceiveGlobalSettings, Function()
                                                          End Function
        AddHandler connection.OnPropertyInspectorDidAppear, Function()
                                                            End Function
        AddHandler connection.OnPropertyInspectorDidDisappear, Function()
                                                               End Function

        ' New settings replace the stored ones for every action, but only the delay time and
        ' status keys query the server again at once. The Update methods read the unit from
        ' settings by context, so a changed delayunitid also applies to keys already registered in
        ' a category dictionary.
        AddHandler connection.OnDidReceiveSettings, Function(sender, args)
                                                        Select Case args.Event.Action
                                                            Case "com.gallerel.bds.build"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            Case "com.gallerel.bds.dump"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            Case "com.gallerel.bds.dumpall"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            Case "com.gallerel.bds.exit"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                            Case "com.gallerel.bds.delaytime"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                                GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                            Case "com.gallerel.bds.delaystate"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                                GetDelayUpdate(args.Event.Context, args.[Event].Payload.Settings)
                                                            Case "com.gallerel.bds.censorpre", "com.gallerel.bds.censorpost", "com.gallerel.bds.cough", "com.gallerel.bds.delaysafe"
                                                                CaptureSettings(args.Event.Context, args.[Event].Payload.Settings)
                                                        End Select
                                                    End Function

        ' Removing the context from settings stops the key handlers and Update methods from acting
        ' on the key. Its entry in the category dictionaries stays, but every Update method skips
        ' contexts that have no settings.
        AddHandler connection.OnWillDisappear, Function(sender, args)
                                                   SyncLock messageCounter
                                                       If messageCounter.ContainsKey(args.[Event].Context) Then
                                                           messageCounter.Remove(args.[Event].Context)
                                                       End If
                                                   End SyncLock
                                                   SyncLock stashed
                                                       If stashed.Contains(args.[Event].Context) Then
                                                           stashed.Remove(args.[Event].Context)
                                                       End If
                                                   End SyncLock
                                                   SyncLock settings
                                                       If settings.ContainsKey(args.[Event].Context) Then
                                                           settings.Remove(args.[Event].Context)
                                                       End If
                                                   End SyncLock
                                               End Function
        ' Run starts the connection, and this thread waits up to 10 seconds for OnConnected; if it
        ' doesn't arrive, the method returns without entering the loop.
        connection.Run()
        If connected.WaitOne(TimeSpan.FromSeconds(10)) Then
            ' Wakes once a second until OnDisconnected fires, which keeps the process alive while
            ' the event handlers do the work.
            While Not disconnected.WaitOne(TimeSpan.FromMilliseconds(1000))
                SyncLock messageCounter
                    For Each counted In messageCounter.ToArray()
                        connection.SetTitleAsync(counted.Value.ToString(), counted.Key, SDKTarget.HardwareAndSoftware)
                        messageCounter(counted.Key) += 1
                    Next
                End SyncLock
                SyncLock stashed
                    For Each context In stashed
                    Next
                    stashed.Clear()
                End SyncLock
            End While
        End If
    End Sub

#Region "bdstcp"

    ''' <summary>
    ''' With an empty context, queries the unit of every stored key; with a context, only that key's
    ''' unit. For each unit it subscribes to BUILD and EXIT and fetches DELAYSIZE, DELAYTIME,
    ''' DELAYSTATUS and DELAYSAFE, each as its own LOGIN-prefixed send, and the replies arrive later
    ''' through bdstcpDataReceived. Any exception is discarded so the calling handler carries on;
    ''' with a context whose settings lack delayunitid, the lookup throws and nothing is sent.
    ''' </summary>
    Public Shared Sub GetDelayUpdate(Optional context As String = "", Optional payload As JObject = Nothing)
        Try
            Dim delayunitid
            If context = "" Then
                SyncLock settings
                    ' Iterates a snapshot while holding the settings lock, so CaptureSettings
                    ' can't change the dictionary during the loop.
                    For Each item In settings.ToArray()
                        settings(item.Key).TryGetValue("delayunitid", delayunitid)
                        ' Only keys whose settings carry a delayunitid are queried. DELAYSIZE is
                        ' requested before DELAYTIME, so if the server answers in order, delaySize
                        ' is already stored when the first time value is drawn.
                        If delayunitid <> "" Then
                            bdstcp.SendData("LOGIN" & vbCrLf &
                                            "GET DELAY_" & delayunitid & ".DELAYSIZE" & vbCrLf)
                            bdstcp.SendData("LOGIN" & vbCrLf &
                                "SUB DELAY_" & delayunitid & ".BUILD" & vbCrLf)
                            bdstcp.SendData("LOGIN" & vbCrLf &
                                "SUB DELAY_" & delayunitid & ".EXIT" & vbCrLf)
                            bdstcp.SendData("LOGIN" & vbCrLf &
                                            "GET DELAY_" & delayunitid & ".DELAYTIME" & vbCrLf)
                            bdstcp.SendData("LOGIN" & vbCrLf &
                                "GET DELAY_" & delayunitid & ".DELAYSTATUS" & vbCrLf)
                            bdstcp.SendData("LOGIN" & vbCrLf &
                                "GET DELAY_" & delayunitid & ".DELAYSAFE" & vbCrLf)
                        End If
                    Next
                End SyncLock
            Else
                Dim settingsjo As JObject
                settings.TryGetValue(context, settingsjo)
                If settingsjo IsNot Nothing Then
                    ' The raw JValue is concatenated as it is, so a stored id of 2 produces GET
                    ' DELAY_2.DELAYSIZE.
                    Dim unitid = TryCast(settingsjo.Item("delayunitid"), JValue).Value
                    bdstcp.SendData("LOGIN" & vbCrLf &
                            "GET DELAY_" & unitid & ".DELAYSIZE" & vbCrLf)
                    bdstcp.SendData("LOGIN" & vbCrLf &
                        "SUB DELAY_" & unitid & ".BUILD" & vbCrLf)
                    bdstcp.SendData("LOGIN" & vbCrLf &
                        "SUB DELAY_" & unitid & ".EXIT" & vbCrLf)
                    bdstcp.SendData("LOGIN" & vbCrLf &
                        "GET DELAY_" & unitid & ".DELAYTIME" & vbCrLf)
                    bdstcp.SendData("LOGIN" & vbCrLf &
                        "GET DELAY_" & unitid & ".DELAYSTATUS" & vbCrLf)
                    bdstcp.SendData("LOGIN" & vbCrLf &
                        "GET DELAY_" & unitid & ".DELAYSAFE" & vbCrLf)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each Send method resolves the key's delayunitid from settings and sends one LOGIN-prefixed
    ''' SET line; a key with no settings or no delayunitid sends nothing. For unit 1 and value
    ''' "True", this sends SET DELAY_1.CENSOR=TRUE.
    ''' </summary>
    Public Shared Sub SendCensorPreCommand(context As String, value As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                "SET DELAY_" & unitid & ".CENSOR=" & value.ToUpper & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the COUGH property: TRUE while the key is held, FALSE on release.
    ''' </summary>
    Public Shared Sub SendCoughCommand(context As String, value As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                        "SET DELAY_" & unitid & ".COUGH=" & value.ToUpper & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the CENSORPOST property, driven by press and release.
    ''' </summary>
    Public Shared Sub SendCensorPostCommand(context As String, value As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                        "SET DELAY_" & unitid & ".CENSORPOST=" & value.ToUpper & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Writes BUILD to DELAYCONTROL. The key isn't redrawn here; its colour changes only when a
    ''' line containing STATE=BUILDING comes back through bdstcpDataReceived.
    ''' </summary>
    Public Shared Sub SendBuildCommand(context As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                        "SET DELAY_" & unitid & ".DELAYCONTROL=BUILD" & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Writes EXIT to DELAYCONTROL; as with build, the exit keys change colour only on a
    ''' STATE=EXITING line from the server.
    ''' </summary>
    Public Shared Sub SendExitCommand(context As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                            "SET DELAY_" & unitid & ".DELAYCONTROL=EXIT" & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Writes DUMP to DELAYCONTROL; no key state is changed locally.
    ''' </summary>
    Public Shared Sub SendDumpCommand(context As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                            "SET DELAY_" & unitid & ".DELAYCONTROL=DUMP" & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Writes DUMPALL to DELAYCONTROL; no key state is changed locally.
    ''' </summary>
    Public Shared Sub SendDumpAllCommand(context As String)
        Dim jo As JObject
        settings.TryGetValue(context, jo)
        If jo IsNot Nothing AndAlso jo("delayunitid") IsNot Nothing Then
            Dim unitid = DirectCast(jo("delayunitid"), JValue).Value
            bdstcp.SendData("LOGIN" & vbCrLf &
                            "SET DELAY_" & unitid & ".DELAYCONTROL=DUMPALL" & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the key's whole settings object instead of merging, which also drops any delaySize
    ''' or selectedValue stored earlier. A null payload becomes an empty JObject, so later Item
    ''' lookups run on an object rather than on Nothing.
    ''' </summary>
    Public Shared Sub CaptureSettings(context As String, payload As JObject)
        SyncLock settings
            settings(context) = payload
            If settings(context) Is Nothing Then
                settings(context) = New JObject
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Redraws every delay-time key bound to unit: loads images/action1.png relative to the working
    ''' directory, draws a green bar along the bottom and sets the title to the seconds count.
    ''' Without delaySize the bar is 28.8 pixels per second, so 10 seconds give 288; with delaySize
    ''' 20 and 5 seconds it is 288 / 20 * 5 = 72.
    ''' </summary>
    Public Shared Sub UpdateDelayTime(unit As String, keys As Dictionary(Of String, JObject), connection As streamdeck_client_csharp.StreamDeckConnection, delaytimecount As Object)
        SyncLock keys
            For Each jo In keys.ToArray
                Dim delayunitid As JValue
                Dim settingsjo As JObject
                settings.TryGetValue(jo.Key, settingsjo)
                If settingsjo IsNot Nothing Then
                    settingsjo.TryGetValue("delayunitid", delayunitid)
                    If delayunitid IsNot Nothing Then
                        Dim unitid = DirectCast(settingsjo.Item("delayunitid"), JValue).Value
                        ' unit is the one character that bdstcpDataReceived takes after DELAY_,
                        ' and it is compared with the stored delayunitid.
                        If unit = unitid Then
                            Dim keyImage As Image = Image.FromFile("images/action1.png")
                            Dim g As Graphics = Graphics.FromImage(keyImage)

                            Dim barWidth As Integer = CInt(28.8 * CInt(delaytimecount))
                            If settings(jo.Key).Item("delaySize") IsNot Nothing Then
                                barWidth = CInt((288 / CInt(settings(jo.Key).Item("delaySize"))) * CInt(delaytimecount))
                            End If

                            g.FillRectangle(New SolidBrush(Color.Green), 0, 189, barWidth, 60)
                            connection.SetTitleAsync(delaytimecount, jo.Key, SDKTarget.HardwareAndSoftware)
                            connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                            g.Dispose()
                            keyImage.Dispose()
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the unit's size in seconds, as the string delaySize, in the settings of each
    ''' delay-time key bound to unit. It keeps the first value once set, so a later size reply for
    ''' the same settings object isn't stored until CaptureSettings replaces that object.
    ''' </summary>
    Public Shared Sub UpdateDelaySize(unit As String, keys As Dictionary(Of String, JObject), connection As streamdeck_client_csharp.StreamDeckConnection, delaysize As Object)
        SyncLock keys
            For Each jo In keys.ToArray
                Dim delayunitid As JValue
                Dim settingsjo As JObject
                settings.TryGetValue(jo.Key, settingsjo)
                If settingsjo IsNot Nothing Then
                    settingsjo.TryGetValue("delayunitid", delayunitid)
                    If delayunitid IsNot Nothing Then
                        Dim unitid = DirectCast(settingsjo.Item("delayunitid"), JValue).Value
                        If unit = unitid Then
                            If settings(jo.Key).Item("delaySize") Is Nothing Then
                                settings(jo.Key).Item("delaySize") = JValue.CreateString(delaysize)
                            End If
                            ' This points the key's entry at the settings object, so the
                            ' stored size is what UpdateDelayTime reads.
                            keys(jo.Key) = settings(jo.Key)
                        End If
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets a colour and a title on every key in keys bound to unit. BUILDING and the two in-delay
    ''' spellings fill a shared 40 by 40 bitmap with dark green, EXITING fills it with yellow, and
    ''' IDLE switches to an image from the assembly's resources. IDLE and the in-delay states also
    ''' force the unit's build and exit keys to their override colour. Any other text, such as the
    ''' safe captions, becomes only the title.
    ''' </summary>
    Public Shared Sub UpdateDelayStatus(unit As String, keys As Dictionary(Of String, JObject), connection As streamdeck_client_csharp.StreamDeckConnection, status As Object)
        Dim keyImage As New Bitmap(40, 40)
        Dim g As Graphics = Graphics.FromImage(keyImage)
        SyncLock keys
            For Each jo In keys.ToArray
                Dim delayunitid As JValue
                Dim settingsjo As JObject
                settings.TryGetValue(jo.Key, settingsjo)
                If settingsjo IsNot Nothing Then
                    settingsjo.TryGetValue("delayunitid", delayunitid)
                    If delayunitid IsNot Nothing Then
                        Dim unitid = DirectCast(settingsjo.Item("delayunitid"), JValue).Value
                        If unit = unitid Then
                            If status = "BUILDING" Then
                                g.FillRectangle(New SolidBrush(Color.FromArgb(34, 139, 34)), 0, 0, 40, 40)
                                connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                            ElseIf status = "EXITING" Then
                                g.FillRectangle(New SolidBrush(Color.FromArgb(255, 255, 0)), 0, 0, 40, 40)
                                connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                            ElseIf status = "IDLE" Then
                                UpdateBuild(unit, delaybuild, connection, True)
                                UpdateExit(unit, delayexit, connection, True)
                                Dim assembly = Reflection.Assembly.GetExecutingAssembly()
                                Dim manifestStream = assembly.GetManifestResourceStream("fenritra.action1.bmp")
                                ' From here on keyImage refers to the resource image, so any later
                                ' keys in the same loop are sent that image.
                                keyImage = Image.FromStream(manifestStream)
                                connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                            ElseIf status = "IN_DELAY" Then
                                g.FillRectangle(New SolidBrush(Color.FromArgb(34, 139, 34)), 0, 0, 40, 40)
                                UpdateBuild(unit, delaybuild, connection, True)
                                UpdateExit(unit, delayexit, connection, True)
                                ' IN_DELAY is shown with a space; because status is reassigned,
                                ' any later key in this loop takes the IN DELAY branch, which
                                ' draws the same way.
                                status = "IN DELAY"
                                connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                            ElseIf status = "IN DELAY" Then
                                g.FillRectangle(New SolidBrush(Color.FromArgb(34, 139, 34)), 0, 0, 40, 40)
                                UpdateBuild(unit, delaybuild, connection, True)
                                UpdateExit(unit, delayexit, connection, True)
                                connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                            End If
                            connection.SetTitleAsync(status, jo.Key, SDKTarget.HardwareAndSoftware)
                        End If
                    End If
                End If
            Next
        End SyncLock
        g.Dispose()
        keyImage.Dispose()
    End Sub
    ''' <summary>
    ''' Sends one image to every key in keys bound to unit; Value(Of String) reads delayunitid as
    ''' text, so a numeric id 2 and a string "2" both match unit "2".
    ''' </summary>
    Public Shared Sub UpdateImage(unit As String, keys As Dictionary(Of String, JObject), connection As streamdeck_client_csharp.StreamDeckConnection, keyImage As Image)
        SyncLock keys
            For Each jo In keys.ToArray
                Dim settingsjo As JObject
                settings.TryGetValue(jo.Key, settingsjo)
                If settingsjo IsNot Nothing AndAlso unit = settingsjo.Value(Of String)("delayunitid") Then
                    connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                End If
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' The keys parameter receives delaybuild, and the SyncLock is taken on that dictionary.
    ''' </summary>
    Public Shared Sub UpdateBuild(unit As String, keys As Dictionary(Of String, JObject), connection As streamdeck_client_csharp.StreamDeckConnection, Optional oride As Boolean = False)
        ' Toggles each build key bound to unit between bright green with selectedValue "1" and
        ' dark green with "0", then sends the colour; oride True always forces dark green with
        ' "0". A key without selectedValue starts at "1", so the first STATE=BUILDING line draws
        ' it dark, the next one bright, and so on, one flip per line.
        Dim keyImage As New Bitmap(40, 40)
        Dim g As Graphics = Graphics.FromImage(keyImage)
        SyncLock keys
            For Each jo In keys.ToArray
                Dim settingsjo As JObject
                settings.TryGetValue(jo.Key, settingsjo)
                If settingsjo IsNot Nothing AndAlso settingsjo.Item("delayunitid") IsNot Nothing Then
                    Dim unitid = DirectCast(settingsjo.Item("delayunitid"), JValue).Value
                    If unit = unitid Then
                        If settings(jo.Key).Item("selectedValue") Is Nothing Then
                            settings(jo.Key).Item("selectedValue") = JValue.CreateString("1")
                        End If
                        ' Pointing the entry at the settings object means the selectedValue
                        ' written below lives in settings and lasts until CaptureSettings replaces
                        ' it.
                        keys(jo.Key) = settings(jo.Key)
                        If keys(jo.Key).Item("selectedValue") = "0" And oride = False Then
                            keys(jo.Key).Item("selectedValue") = "1"
                            g.FillRectangle(New SolidBrush(Color.FromArgb(124, 252, 0)), 0, 0, 40, 40)
                        Else
                            keys(jo.Key).Item("selectedValue") = "0"
                            g.FillRectangle(New SolidBrush(Color.FromArgb(34, 139, 34)), 0, 0, 40, 40)
                        End If
                        connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                    End If
                End If
            Next
        End SyncLock
        g.Dispose()
        keyImage.Dispose()
    End Sub

    ''' <summary>
    ''' Same toggle as UpdateBuild for the exit keys: pale yellow for "1", yellow for "0", and
    ''' yellow with "0" when oride is True.
    ''' </summary>
    Public Shared Sub UpdateExit(unit As String, keys As Dictionary(Of String, JObject), connection As streamdeck_client_csharp.StreamDeckConnection, Optional oride As Boolean = False)
        Dim keyImage As New Bitmap(40, 40)
        Dim g As Graphics = Graphics.FromImage(keyImage)
        SyncLock keys
            For Each jo In keys.ToArray
                Dim settingsjo As JObject
                settings.TryGetValue(jo.Key, settingsjo)
                If settingsjo IsNot Nothing AndAlso settingsjo.Item("delayunitid") IsNot Nothing Then
                    Dim unitid = DirectCast(settingsjo.Item("delayunitid"), JValue).Value
                    If unit = unitid Then
                        If settings(jo.Key).Item("selectedValue") Is Nothing Then
                            settings(jo.Key).Item("selectedValue") = JValue.CreateString("1")
                        End If
                        keys(jo.Key) = settings(jo.Key)
                        If keys(jo.Key).Item("selectedValue") = "0" And oride = False Then
                            keys(jo.Key).Item("selectedValue") = "1"
                            g.FillRectangle(New SolidBrush(Color.FromArgb(255, 255, 153)), 0, 0, 40, 40)
                        Else
                            keys(jo.Key).Item("selectedValue") = "0"
                            g.FillRectangle(New SolidBrush(Color.FromArgb(255, 255, 0)), 0, 0, 40, 40)
                        End If
                        connection.SetImageAsync(keyImage, jo.Key, SDKTarget.HardwareAndSoftware)
                    End If
                End If
            Next
        End SyncLock
        g.Dispose()
        keyImage.Dispose()
    End Sub
    ''' <summary>
    ''' Routes each received line by the property name it contains. The unit is one character: for
    ''' DELAY_2.DELAYTIME=15000, IndexOf gives 0 and Mid at position 7 picks 2. The value is the
    ''' last 23 - 8 - 10 = 5 characters, 15000, and the title shows 15.
    ''' </summary>
    Public Shared Sub bdstcpDataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)
        ' Splitting on both CR and LF leaves an empty entry between each CRLF pair, and those
        ' entries match no branch.
        Dim receivedarray = Data.Split(ControlChars.Cr, ControlChars.Lf)
        For i = 0 To receivedarray.Count - 1
            If receivedarray(i).Contains("DELAYTIME=") = True Then
                Dim delayvalue As String = Right(receivedarray(i), receivedarray(i).Length - receivedarray(i).IndexOf("DELAYTIME=") - 10)
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                ' Milliseconds become whole seconds through CInt, which rounds halves to even:
                ' 2500 gives 2 and 3500 gives 4.
                Dim delaytimecount = CInt(CInt(delayvalue) / 1000)
                UpdateDelayTime(delayunit, delaytime, connection, delaytimecount.ToString)
            ElseIf receivedarray(i).Contains("DELAYSIZE=") = True Then
                Dim delayvalue As String = Right(receivedarray(i), receivedarray(i).Length - receivedarray(i).IndexOf("DELAYSIZE=") - 10)
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                Dim delaysize = CInt(CInt(delayvalue) / 1000)
                ' Size replies go to the delay-time keys, because only UpdateDelayTime uses
                ' delaySize, for the bar width.
                UpdateDelaySize(delayunit, delaytime, connection, delaysize.ToString)
            ElseIf receivedarray(i).Contains("DELAYSTATUS=") = True Then
                Dim delayvalue As String = Right(receivedarray(i), receivedarray(i).Length - receivedarray(i).IndexOf("DELAYSTATUS=") - 12)
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                UpdateDelayStatus(delayunit, delaystate, connection, delayvalue)
            ElseIf receivedarray(i).Contains("DELAYSTATE=") = True Then
                Dim delayvalue As String = Right(receivedarray(i), receivedarray(i).Length - receivedarray(i).IndexOf("DELAYSTATE=") - 11)
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                UpdateDelayStatus(delayunit, delaystate, connection, delayvalue)
            End If
            ' A separate If rather than ElseIf, so the safe indicator is parsed even when a branch
            ' above has already matched the line.
            If receivedarray(i).Contains("DELAYSAFE=") = True Then
                Dim delayvalue As String = Right(receivedarray(i), receivedarray(i).Length - receivedarray(i).IndexOf("DELAYSAFE=") - 10)
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                Dim bmp1 As Bitmap
                bmp1 = New Bitmap(40, 40)
                Dim g As Graphics = Graphics.FromImage(bmp1)
                g.FillRectangle(Brushes.Red, 0, 0, 40, 40)
                ' Only the exact text TRUE counts as safe; anything else, including lower case or
                ' an empty value, draws red with the Not Safe caption.
                If delayvalue = "TRUE" Then
                    delayvalue = "Delay" & vbCrLf & "Safe"
                    g.FillRectangle(Brushes.Green, 0, 0, 40, 40)
                Else
                    delayvalue = "Delay" & vbCrLf & "Not Safe"
                    g.FillRectangle(Brushes.Red, 0, 0, 40, 40)
                End If
                UpdateDelayStatus(delayunit, delaysafe, connection, delayvalue)
                ' UpdateDelayStatus sets the "Delay Safe" or "Delay Not Safe" title only on keys
                ' for this unit, and UpdateImage sends the colour to the same keys.
                UpdateImage(delayunit, delaysafe, connection, bmp1)
                g.Dispose()
                bmp1.Dispose()
            End If
            ' Matches the substring anywhere in the line, so any line containing STATE=BUILDING
            ' for a unit toggles that unit's build keys once, without override.
            If receivedarray(i).Contains("STATE=BUILDING") = True Then
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                UpdateBuild(delayunit, delaybuild, connection)
            End If
            ' Any line containing STATE=EXITING toggles the unit's exit keys once in the same way.
            If receivedarray(i).Contains("STATE=EXITING") = True Then
                Dim delayunit As String = Mid(receivedarray(i), receivedarray(i).IndexOf("DELAY_") + 7, 1)
                UpdateExit(delayunit, delayexit, connection)
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Launch arguments bound by CommandLine; all four are required, so the parse fails if any is
    ''' absent and RunPlugin never starts.
    ''' </summary>
    Public Class Options
        <[Option]("port", Required:=True, HelpText:="The websocket port to connect to", SetName:="port")>
        Public Property Port As Integer

        <[Option]("pluginUUID", Required:=True, HelpText:="The UUID of the plugin")>
        Public Property PluginUUID As String

        <[Option]("registerEvent", Required:=True, HelpText:="The event triggered when the plugin is registered?")>
        Public Property RegisterEvent As String

        <[Option]("info", Required:=True, HelpText:="Extra JSON launch data")>
        Public Property Info As String
    End Class

    ''' <summary>
    ''' Waits the given milliseconds, then runs the action. Callers don't await the returned task,
    ''' so the wait runs in the background and the caller returns at once; an exception from the
    ''' action stays in that task.
    ''' </summary>
    <DebuggerStepThrough()>
    Public Shared Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function
End Class
