Imports HoWiGS

''' <summary>
''' The jobs that run without a controller: start, settings, language, about, loading and previewing
''' a file, the special-moves menu and the comment copy.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' Returns every control nested under parent at any depth, each one before its own children,
    ''' and leaves parent itself out, so the layout checks also reach controls inside panels and
    ''' group boxes.
    ''' </summary>
    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    <Fact>
    Public Sub StartShowsEveryControlLaidOutAndLabelled()
        Using d As New Driver()
            Assert.Equal("Connect", d.Ctl(Of Button)("btConnect").Text)
            For Each c As Control In AllControls(d.Form)
                ' Bounds is measured in the parent's client coordinates, so this fails whenever
                ' any edge of the control lies outside its parent's visible area.
                Assert.True(c.Parent.ClientRectangle.Contains(c.Bounds), c.Name & " is cut off")
                If TypeOf c Is Button OrElse TypeOf c Is Label Then Assert.False(String.IsNullOrWhiteSpace(c.Text), c.Name & " has no text")
                For Each other As Control In c.Parent.Controls
                    ' Only a menu strip skips its own sibling checks; any other control is still
                    ' checked against the menu strip, because the menu strip can be the other
                    ' control.
                    If other IsNot c AndAlso Not TypeOf c Is MenuStrip Then Assert.False(c.Bounds.IntersectsWith(other.Bounds), c.Name & " overlaps " & other.Name)
                Next
            Next
            Assert.All(d.Ctl(Of MenuStrip)("MainMenuStripControl").Items.Cast(Of ToolStripItem), Sub(i) Assert.NotEqual("", i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreReadAtStartAndSavedAtClose()
        ' The text handed to the driver is INI content with bare line-feed separators and a key
        ' that has a space and mixed case, which exercises the reader's parsing.
        Using d As New Driver("[Cutting]" & vbLf & "hotWire Temperature=420" & vbLf & "FeedRate=250" & vbLf & "Wire Length=900" & vbLf &
                              "[Jogging]" & vbLf & "Distance=5" & vbLf & "JogFeedRate=600" & vbLf)
            Assert.Equal("420", d.Ctl(Of TextBox)("txtHotWire").Text)
            Assert.Equal("900", d.Ctl(Of TextBox)("txtWireLength").Text)
            ' The expected 890 is ten less than the 900 read as wire length, so the wing box is
            ' derived from the wire length rather than read from the file.
            Assert.Equal("890", d.Ctl(Of TextBox)("txtWingLength").Text)
            Assert.Equal("5", d.Ctl(Of TextBox)("txtDistance").Text)
            ' The feed-rate box shows the Jogging JogFeedRate of 600; the Cutting FeedRate of 250
            ' appears in none of the boxes checked here.
            Assert.Equal("600", d.Ctl(Of TextBox)("txtFeedrate").Text)
            ' The jog feedrate is copied into the feed box at start
            Assert.Equal("600", d.Ctl(Of TextBox)("txtFeed").Text)

            d.Ctl(Of TextBox)("txtHotWire").Text = "500"
            d.Ctl(Of TextBox)("txtWireLength").Text = "1000"
            d.Ctl(Of TextBox)("txtDistance").Text = "2"
            ' Closing the form is what writes the edited values, and a fresh IniFile reads them
            ' back from disk.
            d.Form.Close()
            Dim ini As New IniFile(Driver.ConfigPath)
            Assert.Equal("500", ini.Read("Cutting", "hotWire Temperature", ""))
            Assert.Equal("1000", ini.Read("Cutting", "Wire Length", ""))
            Assert.Equal("2", ini.Read("Jogging", "Distance", ""))
            ' The input had no Settings section, so this checks that the language is written on
            ' close as EN.
            Assert.Equal("EN", ini.Read("Settings", "Language", ""))
        End Using
    End Sub

    <Fact>
    Public Sub FrenchConfigGivesFrenchWindowAndMessagesAndLanguageTogglesBackToEnglish()
        Using d As New Driver("[Settings]" & vbLf & "Language=FR" & vbLf)
            Assert.Equal("Connecter", d.Ctl(Of Button)("btConnect").Text)
            ' Run is clicked with no file loaded, so the message it records is the French "load a
            ' file first" text.
            d.Ctl(Of Button)("btRun").PerformClick()
            Assert.Equal("Chargez d'abord un fichier G-code.", d.Messages.Last())

            ' From FR the language item switches to English and writes EN to the file at once,
            ' without waiting for the form to close.
            d.Ctl(Of ToolStripMenuItem)("LanguageToolStripMenuItem").PerformClick()
            Assert.Equal("Application is now set to English. Please restart.", d.Messages.Last())
            Assert.Equal("EN", New IniFile(Driver.ConfigPath).Read("Settings", "Language", ""))
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndAFailedLinkGivesAMessage()
        ' PATH is saved so it can be restored, because the test empties it of browsers further
        ' down.
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        Using d As New Driver()
            ' The driver answers the About prompt with Cancel, so no link is opened and only the
            ' one About message is recorded.
            d.Answer = "Cancel"
            d.Ctl(Of ToolStripMenuItem)("AboutToolStripMenuItem").PerformClick()
            Assert.Equal(1, d.Messages.Count)
            Assert.StartsWith("hoWiGS v1.02 --> ", d.Messages(0))

            ' With no browser to be found, OK fails to open the page
            d.Answer = "OK"
            ' With PATH holding only the temp folder, no browser can be started. The Finally block
            ' restores PATH even if the click throws, because later tests run in the same process.
            Environment.SetEnvironmentVariable("PATH", IO.Path.GetTempPath())
            Try
                d.Ctl(Of ToolStripMenuItem)("AboutToolStripMenuItem").PerformClick()
            Finally
                Environment.SetEnvironmentVariable("PATH", path)
            End Try
            Assert.StartsWith("Unable to open the link: ", d.Messages.Last())
        End Using
    End Sub

    <Fact>
    Public Sub OpenFillsTheListReadsTheHeaderAndBuildsThePath()
        Using d As New Driver()
            d.OpenSample("menuOpen")
            Assert.Equal(16, d.Ctl(Of ListBox)("lbxGcode").Items.Count)
            Assert.Equal("810", d.Ctl(Of TextBox)("txtWireLength").Text)
            Assert.Equal("790", d.Ctl(Of TextBox)("txtWingLength").Text)
            Assert.Equal({100.0, 40.0, 5.0, 3.0}, {d.Field(Of Double)("stockW"), d.Field(Of Double)("stockH"), d.Field(Of Double)("marginX"), d.Field(Of Double)("marginYBottom")})
            ' The 10 is half the gap between the 810 wire and 790 wing lengths read from the
            ' sample header: (810 − 790) / 2.
            Assert.Equal(10.0, d.Field(Of Double)("zOffset"))
            Dim path As List(Of GcodeStreamer.GCodeStep) = d.Field(Of List(Of GcodeStreamer.GCodeStep))("calculatedPath")
            ' The last step carries command index 4, although the list holds 16 lines.
            Assert.Equal(4, path.Last().CommandIndex)
            Assert.Equal(20.0, path.Max(Function(s) s.RealA))
            Assert.Contains("G-code loaded.", d.ConsoleText)
        End Using
    End Sub

    <Fact>
    Public Sub OpenWithSwapExchangesXWithAAndYWithZ()
        Using d As New Driver()
            ' The replacement gives all four axes distinct values, so the swap can be seen. X10 Y5
            ' Z6 A11 becomes A10 Z5 Y6 X11: the letters trade places and each value stays in its
            ' position.
            d.OpenSample("menuOpenSwap", Driver.SampleGcode.Replace("G1 X10 Y5 Z5 A10", "G1 X10 Y5 Z6 A11"))
            Assert.Contains("G1 A10 Z5 Y6 X11 F3000", d.Ctl(Of ListBox)("lbxGcode").Items.Cast(Of String))
            Dim path As List(Of GcodeStreamer.GCodeStep) = d.Field(Of List(Of GcodeStreamer.GCodeStep))("calculatedPath")
            Assert.Contains(path, Function(s) s.RealX = 11 AndAlso s.RealA = 10 AndAlso s.RealY = 6 AndAlso s.RealZ = 5)
            ' The tag of a special-move item holds its command text, and that text is swapped as
            ' well.
            Assert.Equal("G1 A0 Z0 Y0 X0 F3000", d.Ctl(Of ToolStripMenuItem)("menuSpecialMoves").DropDownItems(0).Tag)
            Assert.Contains("swapped", d.ConsoleText)
        End Using
    End Sub

    <Fact>
    Public Sub PreviewDrawsThePathAndWheelDragAndFitMoveTheView()
        Using d As New Driver()
            d.OpenSample("menuOpen")
            Dim pic As PictureBox = d.Ctl(Of PictureBox)("pic3d")
            ' A delta of 120 is one wheel notch, and the assertion below expects it to take the
            ' zoom to 1.1 at four-decimal precision.
            Driver.Raise(pic, "OnMouseWheel", Driver.Mouse(delta:=120))
            Assert.Equal(1.1F, d.Field(Of Single)("viewZoom"), 4)
            Dim before As PointF = d.Field(Of PointF)("viewOffset")
            Driver.Raise(pic, "OnMouseDown", Driver.Mouse(10, 10))
            Assert.True(pic.Focused, "a press on the view must give it the focus, or the wheel never reaches it")
            Driver.Raise(pic, "OnMouseMove", Driver.Mouse(30, 25))
            Driver.Raise(pic, "OnMouseUp", Driver.Mouse(30, 25))
            ' A drag from (10,10) to (30,25) moves the offset by exactly (20,15), the mouse
            ' movement without any zoom scaling.
            Assert.Equal(New PointF(before.X + 20, before.Y + 15), d.Field(Of PointF)("viewOffset"))

            d.Ctl(Of Button)("btFind").PerformClick()
            Dim zoom As Single = d.Field(Of Single)("viewZoom")
            Dim offset As PointF = d.Field(Of PointF)("viewOffset")
            For Each s As GcodeStreamer.GCodeStep In d.Field(Of List(Of GcodeStreamer.GCodeStep))("calculatedPath")
                For Each p As PointF In {s.Left, s.Right}
                    ' A path point lands on screen at centre + offset + point × zoom. After the
                    ' fit, every Left and Right point of every step must fall inside the picture
                    ' box.
                    Assert.InRange(pic.Width / 2 + offset.X + p.X * zoom, 0, pic.Width)
                    Assert.InRange(pic.Height / 2 + offset.Y + p.Y * zoom, 0, pic.Height)
                Next
            Next

            ' The fitted view shows the green wire-end path
            Using bmp As New Bitmap(pic.Width, pic.Height)
                pic.DrawToBitmap(bmp, New Rectangle(0, 0, pic.Width, pic.Height))
                Dim green As Integer = 0
                ' Stepping by 2 in both directions samples a quarter of the pixels, which is
                ' enough to detect a drawn line.
                For x As Integer = 0 To bmp.Width - 1 Step 2
                    For y As Integer = 0 To bmp.Height - 1 Step 2
                        Dim c As Color = bmp.GetPixel(x, y)
                        If c.G > 100 AndAlso c.R < 100 AndAlso c.B < 100 Then green += 1
                    Next
                Next
                ' More than 20 sampled pixels must pass the green test (G above 100, R and B below
                ' 100).
                Assert.True(green > 20, "no path drawn")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WireAndWingBoxesRecomputeThePreviewOrTurnRed()
        Using d As New Driver()
            d.OpenSample("menuOpen")
            Dim wing As TextBox = d.Ctl(Of TextBox)("txtWingLength")
            wing.Text = "700"
            ' The new zOffset is half the gap between wire and wing: (810 − 700) / 2 = 55.
            Assert.Equal(55.0, d.Field(Of Double)("zOffset"))
            Dim lastStep As GcodeStreamer.GCodeStep = d.Field(Of List(Of GcodeStreamer.GCodeStep))("calculatedPath").Last()
            ' The expectation works out to 55 × cos 35° × 0.4 = 55 × 0.81915 × 0.4 ≈ 18.021,
            ' checked to three decimals.
            Assert.Equal(55 * Math.Cos(35 * Math.PI / 180) * 0.4, lastStep.IntLeft.X, 3)

            wing.Text = "abc"
            Assert.Equal(Color.MistyRose, wing.BackColor)
            ' Text that is not a number turns the box pink and leaves wingLength at the last
            ' accepted value of 700.
            Assert.Equal(700.0, d.Field(Of Double)("wingLength"))
            ' A negative wire length is rejected in the same way as text.
            d.Ctl(Of TextBox)("txtWireLength").Text = "-5"
            Assert.Equal(Color.MistyRose, d.Ctl(Of TextBox)("txtWireLength").BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub SpecialMovesAreQueuedInTheCommandBox()
        Using d As New Driver()
            d.OpenSample("menuOpen")
            Dim items As ToolStripItemCollection = d.Ctl(Of ToolStripMenuItem)("menuSpecialMoves").DropDownItems
            Assert.Equal({"Goto Home", "Goto Lift"}, items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            items(0).PerformClick()
            items(1).PerformClick()
            ' Each click appends its move's command, with an underscore between commands, in the
            ' order the items were clicked.
            Assert.Equal("G1 X0 Y0 Z0 A0 F3000_G1 Y30 Z30 F3000", d.Ctl(Of TextBox)("txtCommand").Text)
            Assert.Contains("[Goto Lift]: G1 Y30 Z30 F3000", d.ConsoleText)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickCopiesTheCommentOfALine()
        Using d As New Driver()
            d.OpenSample("menuOpen")
            Dim list As ListBox = d.Ctl(Of ListBox)("lbxGcode")
            list.SelectedIndex = 5
            Driver.Raise(list, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal("Home G1 X0 Y0 Z0 A0 F3000", Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub IniFileMatchesNamesWithoutCaseAndKeepsOtherLines()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "howigs-ini-test.ini")
        ' Deleting the fixed temp file first keeps values from an earlier run out of the test, and
        ' File.Delete does not throw when the file is absent.
        IO.File.Delete(path)
        Dim ini As New IniFile(path)
        ' When the file is missing, Read returns the caller's default.
        Assert.Equal("dflt", ini.Read("Cutting", "FeedRate", "dflt"))
        ini.Write("Cutting", "hotWire Temperature", "380")
        ini.Write("Jogging", "Distance", "10")
        ' Section and key names match without regard to case, so these two writes update the
        ' existing entries instead of adding new ones.
        ini.Write("CUTTING", "FeedRate", "100")
        ini.Write("cutting", "HOTWIRE temperature", "400")
        Assert.Equal("400", ini.Read("Cutting", "hotwire Temperature", ""))
        Assert.Equal("dflt", ini.Read("Jogging", "FeedRate", "dflt"))
        ' The Cutting section keeps its first spelling, while the temperature line is rewritten in
        ' place with the latest key spelling. FeedRate, added later, goes at the end of its own
        ' section, ahead of the Jogging header.
        Assert.Equal({"[Cutting]", "HOTWIRE temperature=400", "FeedRate=100", "[Jogging]", "Distance=10"}, IO.File.ReadAllLines(path))
    End Sub
End Class
