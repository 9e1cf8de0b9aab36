Imports System.Drawing

''' <summary>
''' Checks what each display key titles and draws by playing the delay unit's side of the link. Each
''' test starts the plugin through PluginRun and waits for its unit connection. It then makes a key
''' appear with a unit id, reads the queries the plugin sends for it, writes unit lines back and
''' reads the setTitle and setImage messages posted for that key's context. Colours are checked by
''' sampling single pixels of the PNG in a setImage message, so the assertions depend on where the
''' plugin draws as well as on what. NextMessage discards every message it passes over, so the order
''' of reads matters.
''' </summary>
Public Class KeyDisplayTests
    <Fact>
    Public Sub DelayTimeKeyShowsWholeSecondsAndABarScaledByTheDelaySize()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            run.Send("willAppear com.gallerel.bds.delaytime time {""delayunitid"":""1""}")
            ' The LOGIN the plugin sends on connecting is read here too and is filtered out. The
            ' remaining lines must arrive in exactly this order, and the DELAYSAFE query ends the
            ' read.
            Assert.Equal({"GET DELAY_1.DELAYSIZE", "SUB DELAY_1.BUILD", "SUB DELAY_1.EXIT", "GET DELAY_1.DELAYTIME", "GET DELAY_1.DELAYSTATUS", "GET DELAY_1.DELAYSAFE"},
                         run.UnitLinesUntil("DELAYSAFE").Where(Function(line) line <> "LOGIN"))
            ' The size goes out before the time, so the 5000 ms below is measured against a 20000
            ' ms size.
            run.UnitSays("DELAY_1.DELAYSIZE=20000")
            run.UnitSays("DELAY_1.DELAYTIME=5000")
            ' 5000 ms gives a title of 5 whole seconds.
            Assert.Equal("5", run.NextMessage("time", "setTitle")("payload").Value(Of String)("title"))
            Dim image = run.NextMessage("time", "setImage")
            ' 5000 of 20000 ms is a quarter of the size, and the green bar must end between x 71
            ' and x 72.
            Assert.Equal(Color.Green.ToArgb(), PluginRun.Pixel(image, 71, 200).ToArgb())
            Assert.NotEqual(Color.Green.ToArgb(), PluginRun.Pixel(image, 72, 200).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub DelayStateKeyShowsEachState()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            run.Send("willAppear com.gallerel.bds.delaystate state {""delayunitid"":""1""}")
            ' The queries are only drained here, so that later reads start after them.
            run.UnitLinesUntil("DELAYSAFE")
            run.UnitSays("DELAY_1.DELAYSTATE=BUILDING")
            ' The image is read before the title, so the plugin must send a state's setImage ahead
            ' of its setTitle.
            Assert.Equal(Color.FromArgb(34, 139, 34).ToArgb(), PluginRun.Pixel(run.NextMessage("state", "setImage"), 20, 20).ToArgb())
            Assert.Equal("BUILDING", run.NextMessage("state", "setTitle")("payload").Value(Of String)("title"))
            ' A DELAYSTATUS line is taken like DELAYSTATE, and IN_DELAY is titled with a space
            ' instead of the underscore.
            run.UnitSays("DELAY_1.DELAYSTATUS=IN_DELAY")
            Assert.Equal("IN DELAY", run.NextMessage("state", "setTitle")("payload").Value(Of String)("title"))
            run.UnitSays("DELAY_1.DELAYSTATE=IDLE")
            ' For IDLE the key must show the bitmap embedded in the plugin's assembly, compared
            ' here at the same pixel.
            Dim embedded As New Bitmap(GetType(fenritra.broadcastdelayservicecontroller.Program).Assembly.GetManifestResourceStream("fenritra.action1.bmp"))
            Assert.Equal(embedded.GetPixel(20, 20).ToArgb(), PluginRun.Pixel(run.NextMessage("state", "setImage"), 20, 20).ToArgb())
            Assert.Equal("IDLE", run.NextMessage("state", "setTitle")("payload").Value(Of String)("title"))
        End Using
    End Sub

    <Fact>
    Public Sub DelaySafeKeyIsGreenWhenSafeAndRedOtherwise()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            run.Send("willAppear com.gallerel.bds.delaysafe safe {""delayunitid"":""1""}")
            run.Send("willAppear com.gallerel.bds.delaysafe other {""delayunitid"":""2""}")
            ' Each key sends its own set of queries ending in DELAYSAFE, so one read is made for
            ' each of the two keys.
            run.UnitLinesUntil("DELAYSAFE")
            run.UnitLinesUntil("DELAYSAFE")
            run.UnitSays("DELAY_1.DELAYSAFE=TRUE")
            ' The title is two lines, joined by CRLF.
            Assert.Equal("Delay" & vbCrLf & "Safe", run.NextMessage("safe", "setTitle")("payload").Value(Of String)("title"))
            Assert.Equal(Color.Green.ToArgb(), PluginRun.Pixel(run.NextMessage("safe", "setImage"), 20, 20).ToArgb())
            ' A key of another unit shows only its own unit's colour.
            run.UnitSays("DELAY_2.DELAYSAFE=FALSE")
            Assert.Equal(Color.Red.ToArgb(), PluginRun.Pixel(run.NextMessage("other", "setImage"), 20, 20).ToArgb())
            run.UnitSays("DELAY_1.DELAYSAFE=FALSE")
            Assert.Equal("Delay" & vbCrLf & "Not Safe", run.NextMessage("safe", "setTitle")("payload").Value(Of String)("title"))
            Assert.Equal(Color.Red.ToArgb(), PluginRun.Pixel(run.NextMessage("safe", "setImage"), 20, 20).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub BuildAndExitKeysAlternateWhileTheUnitBuildsOrExits()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            ' Keys with no unit yet are passed over.
            run.Send("willAppear com.gallerel.bds.build newbuild")
            run.Send("willAppear com.gallerel.bds.exit newexit")
            run.Send("willAppear com.gallerel.bds.build build {""delayunitid"":""1""}")
            run.Send("willAppear com.gallerel.bds.exit exit {""delayunitid"":""1""}")
            ' Only the two keys with unit 1 send queries, so two reads drain them all.
            run.UnitLinesUntil("DELAYSAFE")
            run.UnitLinesUntil("DELAYSAFE")
            ' All four state lines go out before any read. Each BUILDING line gives the build key
            ' a new image, and each EXITING line gives the exit key one.
            For Each state In {"BUILDING", "BUILDING", "EXITING", "EXITING"}
                run.UnitSays("DELAY_1.DELAYSTATE=" & state)
            Next
            ' Each key alternates between two colours: the build key gives (34,139,34) and then
            ' (124,252,0), and the exit key gives (255,255,0) and then (255,255,153). The build
            ' key's images come first, and NextMessage throws away what it skips, so they must be
            ' read before the exit key's.
            Assert.Equal(Color.FromArgb(34, 139, 34).ToArgb(), PluginRun.Pixel(run.NextMessage("build", "setImage"), 20, 20).ToArgb())
            Assert.Equal(Color.FromArgb(124, 252, 0).ToArgb(), PluginRun.Pixel(run.NextMessage("build", "setImage"), 20, 20).ToArgb())
            Assert.Equal(Color.FromArgb(255, 255, 0).ToArgb(), PluginRun.Pixel(run.NextMessage("exit", "setImage"), 20, 20).ToArgb())
            Assert.Equal(Color.FromArgb(255, 255, 153).ToArgb(), PluginRun.Pixel(run.NextMessage("exit", "setImage"), 20, 20).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub KeysTakeTheirUnitFromDidReceiveSettingsAndForgetItOnWillDisappear()
        Using run As New PluginRun()
            run.AcceptUnitLink()
            run.Send("willAppear com.gallerel.bds.build build")
            run.Send("keyDown com.gallerel.bds.build build")
            run.Send("willAppear com.gallerel.bds.delaysafe safe")
            ' Settings arriving after willAppear give both keys unit 2, and the next press on
            ' build then sends its command.
            run.Send("didReceiveSettings com.gallerel.bds.build build {""delayunitid"":""2""}")
            run.Send("didReceiveSettings com.gallerel.bds.delaysafe safe {""delayunitid"":""2""}")
            run.Send("keyDown com.gallerel.bds.build build")
            ' The safe key's queries for unit 2 come before the press, so only the last line read
            ' is checked.
            Assert.Equal("SET DELAY_2.DELAYCONTROL=BUILD", run.UnitLinesUntil("DELAYCONTROL").Last())
            run.UnitSays("DELAY_2.DELAYSAFE=TRUE")
            Assert.Equal("Delay" & vbCrLf & "Safe", run.NextMessage("safe", "setTitle")("payload").Value(Of String)("title"))
            run.Send("willDisappear com.gallerel.bds.build build")
            ' After willDisappear this press must send nothing. The next DELAYCONTROL line read
            ' has to be the DUMP for unit 3.
            run.Send("keyDown com.gallerel.bds.build build")
            run.Send("willAppear com.gallerel.bds.dump dump {""delayunitid"":""3""}")
            run.Send("keyDown com.gallerel.bds.dump dump")
            Assert.Equal("SET DELAY_3.DELAYCONTROL=DUMP", run.UnitLinesUntil("DELAYCONTROL").Last())
            ' The press on the key with no unit yet did nothing, not even fail.
            run.Send("{""event"":""applicationDidLaunch"",""payload"":{""application"":""x.exe""}}")
            ' NextError fails on any line holding Exception before the App Launch line, so this
            ' checks that the earlier press on the key with no unit logged no exception.
            run.NextError("App Launch")
        End Using
    End Sub
End Class
