Imports HoWiGS

''' <summary>
''' The jobs that talk to the controller, run through the form's handlers, timers and DataReceived
''' handler with the controller stand-in behind its port.
''' </summary>
Public Class ControllerTests
    ''' <summary>
    ''' More moves than the controller queue holds, so the run is still streaming while it moves.
    ''' They are relative, so a line sent twice shows in the end position.
    ''' </summary>
    Private Shared ReadOnly SlowGcode As String = "G21 G91" & vbLf & "M3 S400" & vbLf &
        String.Join(vbLf, Enumerable.Repeat("G1 X1 F300", 40)) & vbLf & "M5" & vbLf

    Private Shared Function Position(d As Driver) As Double()
        Return d.Board(Of Double())("position")
    End Function

    ''' <summary>Waits until the board stands at the position with no move left in its queue.</summary>
    Private Shared Sub WaitForPosition(d As Driver, x As Double, y As Double, z As Double, a As Double)
        d.WaitFor(Function() Position(d).Zip({x, y, z, a}, Function(p, e) Math.Abs(p - e)).Max() < 0.001 AndAlso d.Board(Of ICollection)("queue").Count = 0,
                  String.Format("position {0} {1} {2} {3}", x, y, z, a))
    End Sub

    ''' <summary>Connects, runs SlowGcode and waits until the wire moves.</summary>
    Private Shared Sub StartSlowRun(d As Driver)
        d.Connect()
        d.OpenSample("menuOpen", SlowGcode)
        d.Ctl(Of Button)("btRun").PerformClick()
        ' SlowGcode moves at F300, which is 5 mm/s, so each 1 mm step takes 0.2 s and the 40 steps
        ' take about 8 s. X past 0.5 means the first move is under way.
        d.WaitFor(Function() Position(d)(0) > 0.5, "the run to move")
    End Sub

    <Fact>
    Public Sub ScanListsThePortAndSelectsTheFirst()
        Using d As New Driver()
            d.Ctl(Of Button)("btScan").PerformClick()
            Dim ports As ComboBox = d.Ctl(Of ComboBox)("cbPorts")
            Assert.Equal({"FluidNC-standin"}, ports.Items.Cast(Of String))
            Assert.Equal(0, ports.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectWaitsForTheBoardSetsItsModesAndPollsAndDisconnectCloses()
        Using d As New Driver()
            d.Ctl(Of Button)("btScan").PerformClick()
            Dim started As DateTime = DateTime.Now
            d.Ctl(Of Button)("btConnect").PerformClick()
            Assert.Equal("Disconnect", d.Ctl(Of Button)("btConnect").Text)
            Assert.False(d.Ctl(Of ComboBox)("cbPorts").Enabled)
            Assert.Contains("Port open, waiting for the board...", d.ConsoleText)
            d.WaitFor(Function() d.ConsoleText.Contains("Machine ready."), "the machine to be ready", 15000)
            ' Measured from the click, Machine ready. must appear no sooner than 7.5 s later.
            Assert.True((DateTime.Now - started).TotalSeconds > 7.5)
            Assert.Contains("G91 G21 G94", d.ConsoleText)
            d.WaitFor(Function() Not d.Board(Of Boolean)("absolute"), "relative mode on the board")
            Dim status As Timer = d.Ctl(Of Timer)("tmrStatus")
            Assert.True(status.Enabled AndAlso status.Interval = 150)

            d.Ctl(Of Button)("btConnect").PerformClick()
            Assert.False(status.Enabled)
            Assert.Equal("Connect", d.Ctl(Of Button)("btConnect").Text)
            Assert.True(d.Ctl(Of ComboBox)("cbPorts").Enabled)
            ' After disconnecting, Send refuses with the same message it gives before any
            ' connection.
            d.Ctl(Of Button)("btSend").PerformClick()
            Assert.Equal("Connect to the machine first.", d.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub StatusReportsGiveTheWorkPositionAndTheWireLine()
        Using d As New Driver()
            d.Connect()
            ' The underscore splits this into two lines. The move ends at machine 10,4,2,8. G10
            ' L20 P1 X5 then sets the X offset to planned X 10 minus 5 = 5 and leaves the other
            ' offsets at 0, so the work position is 5,4,2,8.
            d.Send("G90 G1 X10 Y4 Z2 A8 F6000_G10 L20 P1 X5")
            ' All four axes finish together on one straight move, so waiting for A = 8.00 waits
            ' for the whole move.
            d.WaitFor(Function() d.Ctl(Of TextBox)("txtDroA").Text = "A = 8.00", "the A read-out")
            Assert.Equal({"X = 5.00", "Y = 4.00", "Z = 2.00"}, {d.Ctl(Of TextBox)("txtDroX").Text, d.Ctl(Of TextBox)("txtDroY").Text, d.Ctl(Of TextBox)("txtDroZ").Text})
            ' The fields named currentMachine hold the work values here: X is 10 minus 5, not the
            ' machine X of 10.
            Assert.Equal({5.0, 4.0, 2.0, 8.0}, {d.Field(Of Double)("currentMachineX"), d.Field(Of Double)("currentMachineY"), d.Field(Of Double)("currentMachineZ"), d.Field(Of Double)("currentMachineA")})
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleShowsControllerTextButNotBareOk()
        Using d As New Driver()
            d.Connect()
            d.Send("G21_$I")
            d.WaitFor(Function() d.ConsoleText.Contains("error:3"), "the controller's error")
            ' Lines are trimmed, so an ok followed by a CR still counts as a bare ok.
            Assert.DoesNotContain("ok", d.ConsoleText.Split(ControlChars.Lf).Select(Function(l) l.Trim()))
        End Using
    End Sub

    <Fact>
    Public Sub SendSplitsOnUnderscoresAndLineEndsAndReadsCommasAsDots()
        Using d As New Driver()
            d.Ctl(Of Button)("btSend").PerformClick()
            Assert.Equal("Connect to the machine first.", d.Messages.Last())
            d.Connect()
            ' The underscore and the CRLF both split, giving three lines. The board has been
            ' relative since connecting, so from 0 the moves reach X 1.5, Y 2, Z 3, and F6000 from
            ' the first line stays modal for the other two.
            d.Send("G1 X1,5 F6000_G1 Y2" & vbCrLf & "G1 Z3")
            WaitForPosition(d, 1.5, 2, 3, 0)
            ' The command box is emptied once its lines are sent.
            Assert.Equal("", d.Ctl(Of TextBox)("txtCommand").Text)
        End Using
    End Sub

    <Fact>
    Public Sub RunStreamsTheFileToItsEnd()
        Using d As New Driver()
            d.Ctl(Of Button)("btRun").PerformClick()
            Assert.Equal("Load a G-code file first.", d.Messages.Last())
            ' Only the first move's feed changes. The Feed box showing 1200 therefore shows it
            ' took the feed from the file rather than the sample's 3000.
            d.OpenSample("menuOpen", Driver.SampleGcode.Replace("A10 F3000", "A10 F1200"))
            d.Ctl(Of Button)("btRun").PerformClick()
            Assert.Equal("Connect to the machine first.", d.Messages.Last())
            d.Connect()

            d.Ctl(Of Button)("btRun").PerformClick()
            d.WaitFor(Function() d.Ctl(Of TextBox)("txtFeed").Text = "1200", "the feed of the program")
            ' 400 comes from the file's M3 S400.
            Assert.Equal("400", d.Ctl(Of TextBox)("txtHotWire").Text)
            Assert.Equal("Stop heater ", d.Ctl(Of Button)("btHotWire").Text)
            d.WaitFor(Function() d.ConsoleText.Contains("*** End of job: heater off ***"), "the end of the job", 20000)
            ' Counting from 0, with the eight comment lines included, index 15 is the last line,
            ' M30.
            Assert.Equal(15, d.Ctl(Of ListBox)("lbxGcode").SelectedIndex)
            Assert.Equal("Start heater", d.Ctl(Of Button)("btHotWire").Text)
            Assert.False(d.Board(Of Boolean)("heaterOn"))
            ' The file's G90 makes the final X0 Y0 Z0 A0 absolute, and with no work offset the
            ' machine ends at 0.
            Assert.Equal(New Double() {0, 0, 0, 0}, Position(d))
            ' The red trace reached the end of the path
            Assert.Equal(d.Field(Of List(Of GcodeStreamer.GCodeStep))("calculatedPath").Count - 1, d.Field(Of Integer)("executedIndex"))
        End Using
    End Sub

    <Fact>
    Public Sub RunSendsEachLineOnceAndPassesOverALineTheControllerRejects()
        Using d As New Driver()
            d.Connect()
            ' The controller is in G91 since the connection, so a line sent twice would move twice
            d.OpenSample("menuOpen", "G1 X2 F3000" & vbLf & "M3 S300" & vbLf & "G1 Y" & vbLf & "G1 Z4" & vbLf & "M5" & vbLf)
            d.Ctl(Of Button)("btRun").PerformClick()
            d.WaitFor(Function() d.ConsoleText.Contains("*** End of job: heater off ***"), "the end of the job")
            ' G1 Y has a letter with no number, which fails to parse and gets error:2. The run
            ' still goes on to G1 Z4, and the end position of X 2 and Z 4 shows each move ran
            ' once.
            Assert.Contains("error:2", d.ConsoleText)
            Assert.Equal(New Double() {2, 0, 4, 0}, Position(d))
        End Using
    End Sub

    <Fact>
    Public Sub RunTakesEveryAnswerOfAChunk()
        Using d As New Driver()
            ' The preloaded lines are answered in one chunk. Each answer releases a line, so while
            ' the controller's queue is full the lines in flight wait there.
            StartSlowRun(d)
            d.WaitFor(Function() d.Board(Of Queue(Of String))("pendingLines").Count >= 2, "two lines waiting in the controller")
        End Using
    End Sub

    <Fact>
    Public Sub StopShortPressPausesAndResumesARun()
        Using d As New Driver()
            StartSlowRun(d)
            d.Press("btStop", 20)
            d.Pump(300)
            Dim held As Double = Position(d)(0)
            d.Pump(300)
            ' Two reads 300 ms apart being equal confirms the hold.
            Assert.Equal(held, Position(d)(0))
            Assert.Equal("Resume", d.Ctl(Of Button)("btStop").Text)
            Assert.Contains("Paused", d.ConsoleText)

            d.Press("btStop", 20)
            ' The ~ byte clears the hold, and the queued blocks continue.
            d.WaitFor(Function() Position(d)(0) > held + 0.5, "the run to move on")
            Assert.Equal("Pause/Stop", d.Ctl(Of Button)("btStop").Text)
            Assert.True(d.Field(Of Boolean)("isStreaming"))
            ' The resume goes on after the last line sent, so each move is made once
            d.WaitFor(Function() d.ConsoleText.Contains("*** End of job: heater off ***"), "the end of the job", 20000)
            ' Forty relative steps of 1 mm end at exactly 40. A repeated line would end at 41, and
            ' a skipped one at 39.
            Assert.Equal(40.0, Position(d)(0))
        End Using
    End Sub

    <Fact>
    Public Sub StopLongPressStopsAtOnceAndShortPressClearsTheAlarm()
        Using d As New Driver()
            StartSlowRun(d)
            d.Press("btStop", 600)
            d.WaitFor(Function() d.Board(Of Boolean)("alarm"), "the alarm")
            Dim stoppedAt As Double = Position(d)(0)
            d.Pump(300)
            ' The reset cleared the queue and the pending lines, so nothing moves afterwards.
            Assert.Equal(stoppedAt, Position(d)(0))
            Assert.Contains("EMERGENCY STOP", d.ConsoleText)
            Assert.Equal("Start heater", d.Ctl(Of Button)("btHotWire").Text)
            Assert.False(d.Ctl(Of Timer)("tmrStatus").Enabled)

            d.Press("btStop", 20)
            d.WaitFor(Function() Not d.Board(Of Boolean)("alarm"), "the alarm to clear")
            Assert.Contains("Alarm cleared ($X).", d.ConsoleText)
            Assert.True(d.Ctl(Of Timer)("tmrStatus").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub JogShortPressMovesOneStepAndLongPressMovesUntilRelease()
        Using d As New Driver()
            d.Connect()
            d.Ctl(Of TextBox)("txtDistance").Text = "1"
            d.Ctl(Of TextBox)("txtFeedrate").Text = "600"
            For Each name As String In {"btXplus", "btYminus", "btZplus", "btAminus", "btXAplus"}
                d.Press(name, 20)
            Next
            ' With steps of 1, X+ and XA+ give X 2. A- and then XA+ bring A back to 0, Y- gives -1
            ' and Z+ gives 1.
            WaitForPosition(d, 2, -1, 1, 0)
            ' YZ also tilts X and A by the vertical angle; outside +-45 the angle counts as 0
            Dim angle As TextBox = d.Ctl(Of TextBox)("txtVerticalAngle")
            angle.Text = "10"
            d.Press("btYZplus", 20)
            ' tan(10°) is about 0.176. It is added to both X and A, while Y and Z each step by 1.
            Dim tilt As Double = Math.Tan(10 * Math.PI / 180)
            WaitForPosition(d, 2 + tilt, 0, 2, tilt)
            angle.Text = "50"
            ' 50 lies outside ±45, so the box turns orange and the next YZ step leaves X and A
            ' alone.
            Assert.Equal(Color.Orange, angle.BackColor)
            d.Press("btYZminus", 20)
            WaitForPosition(d, 2 + tilt, -1, 1, tilt)

            d.Press("btXminus", 1100)
            d.Pump(200)
            Dim x As Double = Position(d)(0)
            Assert.InRange(x, 2 + tilt - 8, 2 + tilt - 1)
            d.Pump(300)
            Assert.Equal(x, Position(d)(0))
        End Using
    End Sub

    <Fact>
    Public Sub JogDistanceAndFeedrateBoxesSetTheStepAndTheFeed()
        Using d As New Driver()
            d.Connect()
            d.Ctl(Of TextBox)("txtDistance").Text = "2,5"
            ' -3 is rejected, so the step stays 2.5.
            d.Ctl(Of TextBox)("txtDistance").Text = "-3"
            Assert.Equal(2.5, d.Field(Of Double)("jogStep"))
            d.Ctl(Of TextBox)("txtFeedrate").Text = "0"
            ' A zero feedrate reads as 100.
            Assert.Equal(100.0, d.Field(Of Double)("feedRate"))
            d.Ctl(Of TextBox)("txtFeedrate").Text = "900"
            Assert.Equal("900", d.Ctl(Of TextBox)("txtFeed").Text)
            d.Press("btYplus", 20)
            WaitForPosition(d, 0, 2.5, 0, 0)
            Assert.Equal(900.0, d.Board(Of Double)("feed"))
        End Using
    End Sub

    <Fact>
    Public Sub SetZeroMakesTheCurrentPositionZeroAndClearsTheTrace()
        Using d As New Driver()
            d.Connect()
            d.Send("G1 X3 Y2 F6000")
            WaitForPosition(d, 3, 2, 0, 0)
            ' Set to 7 by reflection so that the reset to 0 below can be seen.
            GetType(GcodeStreamer).GetField("executedIndex", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(d.Form, 7)
            d.Ctl(Of Button)("btSetZero").PerformClick()
            d.WaitFor(Function() d.Board(Of Double())("wco")(0) = 3, "the work offset")
            Assert.Equal(New Double() {3, 2, 0, 0}, d.Board(Of Double())("wco"))
            d.WaitFor(Function() d.Ctl(Of TextBox)("txtDroX").Text = "X = 0.00", "the X read-out")
            Assert.Equal(0, d.Field(Of Integer)("executedIndex"))
            Assert.Contains("Soft reset done, work zero set.", d.ConsoleText)
        End Using
    End Sub

    <Fact>
    Public Sub GoToZeroMovesBackAtTheJogFeedrateAndStaysRelative()
        Using d As New Driver()
            d.Connect()
            d.Ctl(Of TextBox)("txtFeedrate").Text = "6000"
            d.Send("G1 X4 Z2")
            WaitForPosition(d, 4, 0, 2, 0)
            d.Ctl(Of Button)("btGotoZero").PerformClick()
            WaitForPosition(d, 0, 0, 0, 0)
            ' Going to zero must leave the board in G91 afterwards.
            d.WaitFor(Function() Not d.Board(Of Boolean)("absolute"), "relative mode")
            Assert.Contains("Going to work zero", d.ConsoleText)
        End Using
    End Sub

    <Fact>
    Public Sub HotWireButtonTogglesTheHeaterAndPowerChangesAreSentClamped()
        Using d As New Driver()
            d.Connect()
            d.Ctl(Of TextBox)("txtHotWire").Text = "380"
            d.Ctl(Of Button)("btHotWire").PerformClick()
            d.WaitFor(Function() d.Board(Of Boolean)("heaterOn"), "the heater on")
            Assert.Equal(380.0, d.Board(Of Double)("spindleSpeed"))
            Assert.Equal("Stop heater ", d.Ctl(Of Button)("btHotWire").Text)
            d.Ctl(Of TextBox)("txtHotWire").Text = "1200"
            ' 1200 is above the range, and the board receives 1000.
            d.WaitFor(Function() d.Board(Of Double)("spindleSpeed") = 1000, "the clamped power")
            d.Ctl(Of Button)("btHotWire").PerformClick()
            d.WaitFor(Function() Not d.Board(Of Boolean)("heaterOn"), "the heater off")
            Assert.Equal("Start heater", d.Ctl(Of Button)("btHotWire").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FeedBoxChangeIsSentAsAnFWord()
        Using d As New Driver()
            d.Connect()
            d.Ctl(Of TextBox)("txtFeed").Text = "750,5"
            ' The comma is read as a decimal point, which gives 750.5.
            d.WaitFor(Function() d.Board(Of Double)("feed") = 750.5, "the feed")
        End Using
    End Sub
End Class
