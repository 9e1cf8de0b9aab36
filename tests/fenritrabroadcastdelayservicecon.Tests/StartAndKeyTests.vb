Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Checks how the plugin starts and what its keys send. It registers with the host using the uuid
''' on its command line. It ends without connecting when an option is missing. It logs in again,
''' with its keys' queries, after the unit drops the link, and each press sends the matching SET
''' line. Application launch and terminate events reach standard error. Every test but one runs the
''' plugin through PluginRun. The missing-option test starts the plugin on its own, with no host.
''' </summary>
Public Class StartAndKeyTests
    <Fact>
    Public Sub RegistersWithTheUuidItWasGiven()
        Using run As New PluginRun()
            Dim uuid = run.NextError("-pluginUUID").Split(" "c).SkipWhile(Function(word) word <> "-pluginUUID").ElementAt(1)
            Dim registration As JObject = Nothing
            ' The host prints every message the plugin sends, and the first of these must be the
            ' registration.
            Assert.True(run.Messages.TryTake(registration, 10000))
            Assert.Equal("registerPlugin", registration.Value(Of String)("event"))
            Assert.Equal(uuid, registration.Value(Of String)("uuid"))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingOptionPrintsHelpAndEndsWithoutConnecting()
        ' Port 0 gives a free port, and the listener stays open, so a connection attempt from the
        ' plugin would show as pending.
        Dim socket As New TcpListener(IPAddress.Loopback, 0)
        socket.Start()
        Dim port = CType(socket.LocalEndpoint, IPEndPoint).Port
        Dim plugin = Process.Start(New ProcessStartInfo(Path.Combine(PluginRun.Folder, "fenritrabroadcastdelayservicecon.exe"),
                                                        $"-port {port} -pluginUUID U -registerEvent registerPlugin") With {
                                       .UseShellExecute = False, .RedirectStandardError = True})
        ' Standard error is read to the end before waiting, so the child cannot block on a full
        ' pipe.
        Dim help = plugin.StandardError.ReadToEnd()
        Assert.True(plugin.WaitForExit(10000))
        ' -info is the option left off, so the help text must name it.
        Assert.Contains("info", help)
        Assert.False(socket.Pending())
        socket.Stop()
    End Sub

    <Fact>
    Public Sub LogsInToTheUnitAndAgainWithItsKeysQueriesAfterItDropsTheLink()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            ' LOGIN is the first line sent on a new link.
            Assert.Equal({"LOGIN"}, run.UnitLinesUntil("LOGIN"))
            run.Send("willAppear com.gallerel.bds.delaytime time {""delayunitid"":""1""}")
            run.UnitLinesUntil("DELAYSAFE")
            run.DropUnitLink()
            run.AcceptUnitLink()
            ' On the new link the plugin sends LOGIN twice and then repeats the appeared key's
            ' queries, beginning with DELAYSIZE.
            Assert.Equal({"LOGIN", "LOGIN", "GET DELAY_1.DELAYSIZE"}, run.UnitLinesUntil("DELAYSIZE"))
        End Using
    End Sub

    <Fact>
    Public Sub PressesSendTheirDelayControlCommands()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            For Each key In {"build", "exit", "dump", "dumpall"}
                run.Send($"willAppear com.gallerel.bds.{key} {key} {{""delayunitid"":""1""}}")
                run.Send($"keyDown com.gallerel.bds.{key} {key} {{""delayunitid"":""1""}}")
            Next
            ' Appearing keys also send queries, so only the SET lines are compared, one
            ' DELAYCONTROL command for each key in press order.
            Assert.Equal({"SET DELAY_1.DELAYCONTROL=BUILD", "SET DELAY_1.DELAYCONTROL=EXIT", "SET DELAY_1.DELAYCONTROL=DUMP", "SET DELAY_1.DELAYCONTROL=DUMPALL"},
                         run.UnitLinesUntil("=DUMPALL").Where(Function(line) line.StartsWith("SET")))
        End Using
    End Sub

    <Fact>
    Public Sub HeldKeysSendTrueOnKeyDownAndFalseOnKeyUp()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            For Each key In {"censorpre", "censorpost", "cough"}
                run.Send($"willAppear com.gallerel.bds.{key} {key} {{""delayunitid"":""1""}}")
                run.Send($"keyDown com.gallerel.bds.{key} {key} {{""delayunitid"":""1""}}")
                run.Send($"keyUp com.gallerel.bds.{key} {key} {{""delayunitid"":""1""}}")
            Next
            ' The censorpre key sets CENSOR rather than CENSORPRE. Each held key sends TRUE on
            ' keyDown and FALSE on keyUp.
            Assert.Equal({"SET DELAY_1.CENSOR=TRUE", "SET DELAY_1.CENSOR=FALSE", "SET DELAY_1.CENSORPOST=TRUE", "SET DELAY_1.CENSORPOST=FALSE", "SET DELAY_1.COUGH=TRUE", "SET DELAY_1.COUGH=FALSE"},
                         run.UnitLinesUntil("COUGH=FALSE").Where(Function(line) line.StartsWith("SET")))
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationLaunchAndTerminateGoToTheDebugOutput()
        Using run As New PluginRun()
            ' Lines starting with { go to the plugin unchanged. No unit link is accepted in this
            ' test.
            run.Send("{""event"":""applicationDidLaunch"",""payload"":{""application"":""x.exe""}}")
            run.Send("{""event"":""applicationDidTerminate"",""payload"":{""application"":""x.exe""}}")
            ' Launch must be logged before terminate, and with no exception line in between.
            run.NextError("App Launch: x.exe")
            run.NextError("App Terminate: x.exe")
        End Using
    End Sub
End Class
