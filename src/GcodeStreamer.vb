Imports System.IO
Imports System.Text.RegularExpressions
Imports System.IO.Ports

''' <summary>
''' Main form. Loads G-code, previews it, and streams it to the controller one acknowledged line at
''' a time, alongside jogging, zeroing and heater control. Serial replies are parsed on the UI
''' thread.
''' </summary>
Public Class GcodeStreamer
    Private versionNumber As String = "hoWiGS v1.02"
    Private WithEvents serialCard As New SerialPort 'To handle serial communication
    Private gcodeLines As New List(Of String)
    Private currentLineIndex As Integer = 0
    Private isStreaming As Boolean = False
    Private feedOverride As Boolean = False
    ''' <summary>
    ''' Holds an index into calculatedPath. It only grows during a run and is reset to 0 on file
    ''' load and on set-zero.
    ''' </summary>
    Private executedIndex As Integer = 0 ' Stores the last physically executed line on the machine

    ' --- Button Click Timer
    Private stopClickTime As DateTime
    Private Const LONG_CLICK_THRESHOLD As Integer = 500 ' ms

    'PreLoad and Refresh
    Dim linesToPreload As Integer = 2
    Dim linesRefreshRate As Integer = 1
    'Optimisation variable
    Dim dynDrawStep As Integer = 4

    ' --- 3D view
    'private variables
    Dim viewZoom As Single = 1.0F
    Dim viewOffset As New PointF(-200, -150) ' Panning offset
    Dim lastMousePos As Point
    Dim isPanning As Boolean = False

    ' --- Language
    Private language As String

    'Config Machine
    Private wireLength As Double = 800
    Private wingLength As Double = 300
    Private zOffset As Double = 0   ' The depth into the foam hidden in the block
    Private stockW As Double = 0
    Private stockH As Double = 0
    Private marginX As Double = 0
    Private marginYBottom As Double = 0

    ' --- Computed path
    Private calculatedPath As New List(Of GCodeStep)
    Private currentMoveIndex As Integer = 0 ' Tracks how far we've drawn

    'Step Values
    Private serialBuffer As String = ""
    Private currentWCO_X As Double = 0
    Private currentWCO_Y As Double = 0
    Private currentWCO_Z As Double = 0
    Private currentWCO_A As Double = 0

    'Jog
    ' Tracks if we are currently executing a jog move to prevent double-stacking
    Private isContinuous As Boolean = False
    Private isJogging As Boolean = False
    Private currentAxis As String = ""
    Private currentDirection As Integer = 0

    Private machineX As Double = 0
    Private machineY As Double = 0
    Private machineA As Double = 0
    Private machineZ As Double = 0
    Private currentMachineX As Double = 0
    Private currentMachineY As Double = 0
    Private currentMachineA As Double = 0
    Private currentMachineZ As Double = 0
    Private jogStep As Double = 10
    Private feedRate As Double = 100

    'Angle
    Private verticalAngle As Double = 0 ' Stores the V-Wing angle

    ' --- Power State
    Private isHeaterOn As Boolean = False
    Private currentSValue As Integer = 0

    'Console
    Private tempBuffer As String = "" ' THE "POCKET"
    Private ReadOnly bufferLock As New Object() ' Prevents them from colliding simultaneously

    ''' <summary>
    ''' The culture must be set before InitializeComponent, because ApplyResources there loads the
    ''' texts for the current UI culture. Any value other than "FR" falls back to en-US.
    ''' </summary>
    Public Sub New()
        Dim ini As IniFile = New IniFile(Application.StartupPath & "\config.ini")
        language = ini.Read("Settings", "Language", "EN")

        ' Map that string to a culture name system understands
        Dim cultureName As String = If(language = "FR", "fr-FR", "en-US")

        ' Force the thread to use this specific language for rendering UI
        Dim ci As New System.Globalization.CultureInfo(cultureName)
        System.Threading.Thread.CurrentThread.CurrentCulture = ci
        System.Threading.Thread.CurrentThread.CurrentUICulture = ci

        InitializeComponent()
    End Sub

    '---Ini file---
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' 1. Initialize the Config Manager
        'Open Config.ini in output root dir
        Dim ini As IniFile = New IniFile(Application.StartupPath & "\config.ini")

        ' 2. Read settings (or create defaults if first time running)
        'Hot wire section
        txtHotWire.Text = ini.Read("Cutting", "hotWire Temperature", "380")
        txtFeed.Text = ini.Read("Cutting", "FeedRate", "100")
        'Machine Settings
        txtWireLength.Text = ini.Read("Cutting", "Wire Length", "810")
        ' Wing length is not stored. It starts at the wire length minus 10, leaving 5 at each end;
        ' for example 810 gives 800.
        txtWingLength.Text = CStr(CDbl(txtWireLength.Text) - 10)
        ' Jogging distance and feedrate
        txtDistance.Text = ini.Read("Jogging", "Distance", "10")
        txtFeedrate.Text = ini.Read("Jogging", "JogFeedRate", "300")
    End Sub

    ''' <summary>
    ''' Wing length is not saved because Load always derives it from the wire length.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'Open Config.ini in output root dir
        Dim ini As IniFile = New IniFile(Application.StartupPath & "\config.ini")

        ' 3. SAVE active parameters when exiting
        ini.Write("Settings", "Language", language)

        'hotwire
        ini.Write("Cutting", "hotwire Temperature", txtHotWire.Text)
        'machine settings
        ini.Write("Cutting", "FeedRate", txtFeed.Text)
        ini.Write("Cutting", "Wire Length", txtWireLength.Text)
        ' Jog Settings
        ini.Write("Jogging", "Distance", txtDistance.Text)
        ini.Write("Jogging", "JogFeedRate", txtFeedrate.Text)
    End Sub

    Private Sub btScan_Click(sender As Object, e As EventArgs) Handles btScan.Click
        ' 1. Clear existing items
        cbPorts.Items.Clear()
        Try
            ' 2. Get array of available COM port names
            Dim ports As String() = SerialPort.GetPortNames()
            If ports.Length > 0 Then
                ' 3. Add them to the combo box
                cbPorts.Items.AddRange(ports)
                ' 4. Select the first one by default for convenience
                cbPorts.SelectedIndex = 0
            Else
                MessageBox.Show(My.Resources.Resource.noPort)
            End If
        Catch ex As Exception
            MessageBox.Show(My.Resources.Resource.scanError & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the stock as a box from x 0 to stockW and y 0 to stockH, between depths zF and zB,
    ''' which are the two foam faces. With stockW and stockH at 0 it collapses to a single line
    ''' between the faces.
    ''' </summary>
    Private Sub DrawBlock(g As Graphics, p As Pen, zF As Double, zB As Double)
        ' Front Face
        Dim x1 As Double = 0
        Dim y1 As Double = 0
        Dim x2 As Double = 0
        Dim y2 As Double = stockH
        Dim x3 As Double = stockW
        Dim y3 As Double = stockH
        Dim x4 As Double = stockW
        Dim y4 As Double = 0
        Dim fTL As PointF = Project3D(x1, y1, zF)
        Dim fBL As PointF = Project3D(x2, y2, zF)
        Dim fBR As PointF = Project3D(x3, y3, zF)
        Dim fTR As PointF = Project3D(x4, y4, zF)

        ' Back Face
        Dim bTL As PointF = Project3D(x1, y1, zB)
        Dim bBL As PointF = Project3D(x2, y2, zB)
        Dim bBR As PointF = Project3D(x3, y3, zB)
        Dim bTR As PointF = Project3D(x4, y4, zB)

        'dessine les bords du stock
        g.DrawPolygon(p, {fTL, fTR, fBR, fBL}) ' Front
        g.DrawPolygon(p, {bTL, bTR, bBR, bBL}) ' Back
        'dessine ligne le lie aux sommets
        g.DrawLine(p, fTL, bTL)
        g.DrawLine(p, fTR, bTR)
        g.DrawLine(p, fBR, bBR)
        g.DrawLine(p, fBL, bBL)
    End Sub

    ' --------------------------------------------------------
    ' --- HELPER: HEADER & REGEX PARSING ---
    ' --------------------------------------------------------
    Private Sub ParseGCodeHeader()
        Dim headerLimit As Integer = Math.Min(gcodeLines.Count - 1, 30) ' Check first 30 lines

        For i As Integer = 0 To headerLimit
            Dim line As String = gcodeLines(i).ToUpper()

            ' 1. Look for WIRE LENGTH
            If line.Contains("WIRE LENGTH:") Then
                ' A missing number yields 0. Setting txtWireLength.Text fires its TextChanged
                ' handler, which recomputes the path because gcodeLines is already loaded.
                wireLength = QuickRegex(line, "WIRE LENGTH:\s*([-+]?[0-9]*\.?[0-9]+)")
                txtWireLength.Text = wireLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' 2. Look for WING LENGTH
            If line.Contains("WING LENGTH:") Then
                wingLength = QuickRegex(line, "WING LENGTH:\s*([-+]?[0-9]*\.?[0-9]+)")
                txtWingLength.Text = wingLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' 3. Look for STOCK SIZE (Width & Height)
            If line.Contains("STOCK SIZE:") Then
                ' The first two numbers on the line are width and height. Example: "(STOCK SIZE:
                ' 300 x 60)" gives 300 and 60.
                Dim ms As MatchCollection = Regex.Matches(line, "([-+]?[0-9]*\.?[0-9]+)")
                If ms.Count >= 2 Then
                    stockW = Double.Parse(ms(0).Value, System.Globalization.CultureInfo.InvariantCulture)
                    stockH = Double.Parse(ms(1).Value, System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If

            ' 4. Look for Margins
            If line.Contains("MARGINS:") Then
                marginX = QuickRegex(line, "X=([-+]?[0-9]*\.?[0-9]+)")
                marginYBottom = QuickRegex(line, "Y_BOTTOM=([-+]?[0-9]*\.?[0-9]+)")
            End If
        Next

        ' Example: wire 810 and wing 800 leave 5 of wire outside the foam at each end.
        zOffset = (wireLength - wingLength) / 2.0
    End Sub

    ''' <summary>
    ''' Returns 0 both when nothing matches and when the number is unreadable, so callers cannot
    ''' tell a missing value from a real 0.
    ''' </summary>
    Private Function QuickRegex(line As String, pattern As String) As Double
        Try
            Dim m As Match = Regex.Match(line, pattern)
            If m.Success Then Return Double.Parse(m.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
        Catch
        End Try
        Return 0.0
    End Function

    ' --------------------------------------------------------
    ' --- MACRO PARSING & PRE-CALCULATION ---
    ' --------------------------------------------------------
    Private Function GetCoord(line As String, axis As String, lastVal As Double) As Double
        ' Returns lastVal when the axis word is absent or unreadable. Example: GetCoord("G1 X12.5
        ' Y3", "X", 7) gives 12.5; with "Z" it gives 7.
        Try
            Dim pattern As String = axis & "\s*([-+]?[0-9]*\.?[0-9]+)"

            Dim coordMatch As Match = Regex.Match(line, pattern, RegexOptions.IgnoreCase)

            If coordMatch.Success Then
                Dim valStr As String = coordMatch.Groups(1).Value.Replace(",", ".")
                Return Double.Parse(valStr, System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch
            Return lastVal
        End Try
        Return lastVal
    End Function


    ''' <summary>
    ''' Reads the first run of digits, '.', '-' and ',' after target; an empty target scans from the
    ''' start. Example: ("M3 S380", "S") gives 380, and "1,5" is read as 1.5. Returns 0 when nothing
    ''' parses.
    ''' </summary>
    Private Function ExtractNumericValue(line As String, target As String) As Double
        Try
            Dim startIndex As Integer = If(target = "", 0, line.IndexOf(target) + target.Length)
            Dim valueString As String = ""
            ' Loop through remaining characters to build the number string
            For i As Integer = startIndex To line.Length - 1
                Dim c As Char = line.Chars(i)
                If Char.IsDigit(c) OrElse c = "."c OrElse c = "-"c OrElse c = ","c Then
                    valueString += c
                ElseIf valueString.Length > 0 Then
                    Exit For 'Stop when the number ends
                End If
            Next
            Return Double.Parse(valueString.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Return 0 'erreur conversion
        End Try
    End Function

    ' --------------------------------------------------------
    ' --- UI INTERACTION: ZOOM & PAN ---
    ' --------------------------------------------------------
    Private Sub pic3d_MouseWheel(sender As Object, e As MouseEventArgs) Handles pic3d.MouseWheel
        ' Each wheel notch changes the zoom by 10%.
        If e.Delta > 0 Then viewZoom *= 1.1F Else viewZoom /= 1.1F
        ' --- Infinite Zoom Out ---
        ' No lower limit, so it never stops shrinking.
        pic3d.Invalidate()
    End Sub

    Private Sub pic3d_MouseDown(sender As Object, e As MouseEventArgs) Handles pic3d.MouseDown
        'Pan on mouse LEFT or MIDDLE click
        If e.Button = MouseButtons.Left Or e.Button = MouseButtons.Middle Then
            isPanning = True
            lastMousePos = e.Location
            pic3d.Focus()
        End If
    End Sub

    Private Sub pic3d_MouseMove(sender As Object, e As MouseEventArgs) Handles pic3d.MouseMove
        If isPanning Then
            ' The pan offset is in screen pixels and is applied before scaling, so dragging moves
            ' the view one-to-one at any zoom.
            viewOffset.X += (e.X - lastMousePos.X)
            viewOffset.Y += (e.Y - lastMousePos.Y)
            lastMousePos = e.Location
            pic3d.Invalidate()
        End If
    End Sub

    Private Sub pic3d_MouseUp(sender As Object, e As MouseEventArgs) Handles pic3d.MouseUp
        isPanning = False
    End Sub

    ''' <summary>
    ''' Owner-drawn list: the line at currentLineIndex gets a dark blue background and '(' comment
    ''' lines are grey. e.Index is -1 when the list is empty.
    ''' </summary>
    Private Sub lbxGcode_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lbxGcode.DrawItem
        If e.Index < 0 Then Return

        Dim itemBackground As Color = Color.FromArgb(30, 30, 30)
        If e.Index = currentLineIndex Then itemBackground = Color.DarkSlateBlue

        Using b As New SolidBrush(itemBackground)
            e.Graphics.FillRectangle(b, e.Bounds)
        End Using

        Dim itemText As String = lbxGcode.Items(e.Index).ToString()
        Dim textColor As Color = Color.White

        ' Gray out G-code comments
        If itemText.Trim().StartsWith("(") Then textColor = Color.Gray

        Using b As New SolidBrush(textColor)
            e.Graphics.DrawString(itemText, e.Font, b, e.Bounds.X + 2, e.Bounds.Y + 2)
        End Using
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Parses a status report such as
    ''' "&lt;Idle|MPos:10.000,5.000,0.000,2.000|WCO:1.000,0.000,0.000,0.000&gt;". Each field is
    ''' recognised by its prefix, and both lists are assumed to be in the order X,Y,Z,A. A field
    ''' with fewer than four numbers throws, the whole frame is ignored, and the last shown position
    ''' stays.
    ''' </summary>
    Private Sub ParseFluidNCStatus(data As String)
        Try
            ' Remove the < > and split by the pipe |
            Dim parts As String() = data.Trim("<"c, ">"c).Split("|"c)
            Dim hasMPos As Boolean = False
            Dim hasWPos As Boolean = False

            Dim xM As Double = 0, yM As Double = 0, zM As Double = 0, aM As Double = 0

            For Each part In parts
                ' --- 1. Extract Position Data ---
                If part.StartsWith("MPos:") Or part.StartsWith("WPos:") Then
                    ' hasWPos records that any position field was seen. hasMPos decides whether
                    ' the work offset is subtracted; a WPos report is used as it is.
                    hasMPos = part.StartsWith("MPos:") 'mpos or wpos...

                    ' Split the coordinates and parse to Double...
                    Dim coords() As String = part.Substring(5).Split(","c)
                    xM = Double.Parse(coords(0), System.Globalization.CultureInfo.InvariantCulture)
                    yM = Double.Parse(coords(1), System.Globalization.CultureInfo.InvariantCulture)
                    zM = Double.Parse(coords(2), System.Globalization.CultureInfo.InvariantCulture)
                    aM = Double.Parse(coords(3), System.Globalization.CultureInfo.InvariantCulture)
                    hasWPos = True
                End If

                ' --- 2. Extract Work Coordinate Offset ---
                If part.StartsWith("WCO:") Then
                    Dim ofs() As String = part.Substring(4).Split(","c)
                    currentWCO_X = Double.Parse(ofs(0), System.Globalization.CultureInfo.InvariantCulture)
                    currentWCO_Y = Double.Parse(ofs(1), System.Globalization.CultureInfo.InvariantCulture)
                    currentWCO_Z = Double.Parse(ofs(2), System.Globalization.CultureInfo.InvariantCulture)
                    currentWCO_A = Double.Parse(ofs(3), System.Globalization.CultureInfo.InvariantCulture)
                End If
            Next

            ' We have a position, update text boxes
            If hasWPos Then
                ' With machine positions, subtract the offset to get the work position
                Dim xW As Double = If(hasMPos, xM - currentWCO_X, xM)
                Dim yW As Double = If(hasMPos, yM - currentWCO_Y, yM)
                Dim zW As Double = If(hasMPos, zM - currentWCO_Z, zM)
                Dim aW As Double = If(hasMPos, aM - currentWCO_A, aM)
                currentMachineX = xW
                currentMachineY = yW
                currentMachineA = aW
                currentMachineZ = zW

                ' This parser is only reached from the BeginInvoke handler, so Invoke runs the
                ' delegate directly on the UI thread.
                Me.Invoke(Sub()
                              ' Update the UI with two decimal places, invariant culture
                              txtDroX.Text = "X = " & xW.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                              txtDroY.Text = "Y = " & yW.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                              txtDroA.Text = "A = " & aW.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                              txtDroZ.Text = "Z = " & zW.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
                          End Sub)

                ' sync highlight of current executed line
                SyncDisplayWithCoords(xW, yW, aW, zW)
            End If
        Catch ex As Exception
            ' Ignore parse errors if data is slightly corrupted
        End Try
    End Sub

    ''' <summary>
    ''' A run is refused without a loaded file or an open port. serialBuffer is cleared first so old
    ''' replies cannot count as acknowledgements for the new run.
    ''' </summary>
    Private Sub btRun_Click(sender As Object, e As EventArgs) Handles btRun.Click
        ' Clear any leftover buffer data
        serialBuffer = ""

        If gcodeLines.Count = 0 Then
            MessageBox.Show(My.Resources.Resource.LoadGCodeFile)
            Return
        End If

        If Not serialCard.IsOpen Then
            MessageBox.Show(My.Resources.Resource.ConnectFirst_)
            Return
        End If

        isStreaming = True
        currentLineIndex = 0
        currentMoveIndex = 0

        ' Faster status polling during streaming keeps the UI responsive and accurate relative to the runtime.
        tmrStatus.Interval = 100
        tmrStatus.Start()

        rtbConsole.Clear()
        rtbConsole.AppendText(My.Resources.Resource.startStreaming & vbCrLf)

        ' Caps the preload for files shorter than it. The field itself is lowered, so the smaller
        ' value also applies to later runs.
        If gcodeLines.Count < linesToPreload Then linesToPreload = gcodeLines.Count
        ' Sends the first lines without waiting for a reply. Every later line is sent from the
        ' DataReceived handler when an 'ok' or 'error' arrives, so with linesToPreload = 2 the
        ' controller holds up to two unacknowledged lines.
        For i As Integer = 1 To linesToPreload
            If i > 1 Then currentLineIndex += 1
            If isStreaming Then SendNextLine()
        Next
    End Sub

    ''' <summary>
    ''' Oblique projection. Depth z shifts a point right by z·cos35°·0.4 and down by z·sin35°·0.4. Y
    ''' is negated because screen Y grows downward. Example: z = 810 shifts a point by about 265.4
    ''' and 185.8.
    ''' </summary>
    Private Function Project3D(x As Double, y As Double, z As Double) As PointF
        Dim angle As Double = 35 * (Math.PI / 180.0) ' 35 degree angle
        Dim k As Double = 0.4
        Dim screenX As Double = x + (z * Math.Cos(angle) * k)
        Dim screenY As Double = -y + (z * Math.Sin(angle) * k)
        Return New PointF(CSng(screenX), CSng(screenY))
    End Function

    ''' <summary>
    ''' Turns the loaded program into small straight steps for the preview. X/Y drive the left end
    ''' of the wire at depth 0, and A/Z drive the right end at depth wireLength. Each step also
    ''' stores where the wire crosses the front and back foam faces. G90/G91 change how the
    ''' following coordinates are read. Every motion line is treated as a straight move, using only
    ''' its X, Y, Z and A words.
    ''' </summary>
    Private Sub PrecomputePath()
        calculatedPath.Clear()
        ' A zero wire length would make fY and bY below divide by zero.
        If wireLength <= 0 Then wireLength = 770
        zOffset = (wireLength - wingLength) / 2.0

        '---init last position---
        Dim lX As Double = 0
        Dim lY As Double = 0
        Dim lZ As Double = 0
        Dim lA As Double = 0

        Dim cmdIdx As Integer = 0
        Dim isRelative As Boolean = False

        Const DISCRETIZE_RES As Double = 0.5

        For Each line As String In gcodeLines

            ' 1. Strip comments properly: (remove parentheses) -
            Dim cleanLine As String = Regex.Replace(line, "\(.*?\)", "").Trim()

            ' Skip if empty or if it's a full-line comment starting with ;
            If String.IsNullOrWhiteSpace(cleanLine) OrElse cleanLine.StartsWith(";") Then Continue For
            ' Drops an inline ';' comment so its letters are not read as axis words.
            If cleanLine.Contains(";") Then cleanLine = cleanLine.Split(";"c)(0).Trim()

            Dim upperLine As String = cleanLine.ToUpper()

            ' 2. Check for absolute/relative mode switching
            If upperLine.Contains("G90") Then isRelative = False
            If upperLine.Contains("G91") Then isRelative = True

            ' 3. Process motion coordinates
            If upperLine.Contains("X") OrElse upperLine.Contains("Y") OrElse upperLine.Contains("Z") OrElse upperLine.Contains("A") Then

                cmdIdx += 1

                ' In relative mode a missing axis word means no movement on that axis, hence the
                ' default of 0. In absolute mode it means the axis keeps its last value.
                Dim gX As Double = GetCoord(upperLine, "X", If(isRelative, 0, lX))
                Dim gY As Double = GetCoord(upperLine, "Y", If(isRelative, 0, lY))
                Dim gZ As Double = GetCoord(upperLine, "Z", If(isRelative, 0, lZ))
                Dim gA As Double = GetCoord(upperLine, "A", If(isRelative, 0, lA))

                Dim absX As Double, absY As Double, absZ As Double, absA As Double

                ' Handle ABSOLUTE vs RELATIVE shift
                If isRelative Then
                    absX = lX + gX
                    absY = lY + gY
                    absZ = lZ + gZ
                    absA = lA + gA
                Else
                    absX = gX
                    absY = gY
                    absZ = gZ
                    absA = gA
                End If


                Dim mX As Double = absX - lX
                Dim mY As Double = absY - lY
                Dim mZ As Double = absZ - lZ
                Dim mA As Double = absA - lA

                Dim dist As Double = Math.Sqrt(mX * mX + mY * mY + mZ * mZ + mA * mA)

                ' Enforce a minimum geometric resolution so arcs are not drawn as single straight lines
                Dim numSteps As Integer = Math.Max(1, CInt(Math.Ceiling(dist / DISCRETIZE_RES)))

                For i As Integer = 1 To numSteps
                    Dim f As Double = i / numSteps
                    Dim subX As Double = lX + (mX * f)
                    Dim subY As Double = lY + (mY * f)
                    Dim subA As Double = lA + (mA * f)
                    Dim subZ As Double = lZ + (mZ * f)

                    Dim st As New GCodeStep()
                    st.RealX = subX : st.RealY = subY : st.RealA = subA : st.RealZ = subZ
                    st.Left = Project3D(subX, subY, 0)
                    st.Right = Project3D(subA, subZ, wireLength)

                    ' Fractions along the wire where the foam faces lie. Example: wire 810 and
                    ' wing 800 give zOffset 5, so fY = 5/810 and bY = 805/810. IntLeft is then the
                    ' wire point 5 units in from the left end.
                    Dim fY As Double = zOffset / wireLength
                    Dim bY As Double = (zOffset + wingLength) / wireLength
                    st.IntLeft = Project3D(subX + ((subA - subX) * fY), subY + ((subZ - subY) * fY), zOffset)
                    st.IntRight = Project3D(subX + ((subA - subX) * bY), subY + ((subZ - subY) * bY), zOffset + wingLength)

                    ' Counts motion lines from 1, not file lines.
                    st.CommandIndex = cmdIdx
                    calculatedPath.Add(st)
                Next

                'for next iteration...
                lX = absX
                lY = absY
                lZ = absZ
                lA = absA
            End If
        Next
    End Sub

    ''' <summary>
    ''' "?" is a real-time status query and needs no line end. Each tick also repaints the preview.
    ''' </summary>
    Private Sub tmrStatus_Tick(sender As Object, e As EventArgs) Handles tmrStatus.Tick
        If serialCard.IsOpen Then
            serialCard.Write("?")
            pic3d.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Moves the red progress cursor to the precomputed step nearest the reported position. Only
    ''' the window from executedIndex to 10 steps ahead is searched, and executedIndex never moves
    ''' back. The cursor therefore advances at most 10 steps per status report, and a path that
    ''' crosses itself cannot pull it backwards. With DISCRETIZE_RES at 0.5 this is at most 5 units
    ''' of combined four-axis travel per report.
    ''' </summary>
    Private Sub SyncDisplayWithCoords(mX As Double, mY As Double, mA As Double, mZ As Double)
        If calculatedPath Is Nothing OrElse calculatedPath.Count = 0 Then Return

        Dim bestMatchIndex As Integer = -1 ' Indicates that no move was found close to the actual.
        Dim smallestDist As Double = Double.MaxValue

        ' Forward Search Window (up to 10 moves ahead)
        Dim searchStart As Integer = Math.Max(0, executedIndex)
        Dim searchEnd As Integer = Math.Min(calculatedPath.Count - 1, executedIndex + 10)

        For i As Integer = searchStart To searchEnd
            Dim pathStep As GCodeStep = calculatedPath(i)

            ' Calculate precision Euclidean error to lock onto the exact vertex that equals the current physical point
            Dim dist As Double = Math.Sqrt(
            (mX - pathStep.RealX) ^ 2 +
            (mY - pathStep.RealY) ^ 2 +
            (mA - pathStep.RealA) ^ 2 +
            (mZ - pathStep.RealZ) ^ 2
        )

            If dist < smallestDist Then
                smallestDist = dist
                bestMatchIndex = i
            End If
        Next

        ' Update the globally accessible, execution tracker cursor
        If bestMatchIndex > executedIndex Then
            executedIndex = bestMatchIndex
        End If
    End Sub

    ''' <summary>
    ''' The drawing order puts the block first, then the path, then the heated fill, and the live
    ''' wire on top. Pen widths are divided by viewZoom because ScaleTransform also scales pens;
    ''' this keeps lines the same on-screen thickness at every zoom.
    ''' </summary>
    Private Sub pic3d_Paint(sender As Object, e As PaintEventArgs) Handles pic3d.Paint
        If calculatedPath Is Nothing OrElse calculatedPath.Count < 2 Then Return

        Dim g As Graphics = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.Clear(Color.FromArgb(20, 20, 20))
        ' Path origin lands at the picture centre plus the pan offset, and everything is then
        ' scaled by viewZoom.
        g.TranslateTransform(CSng(pic3d.Width / 2 + viewOffset.X), CSng(pic3d.Height / 2 + viewOffset.Y))
        g.ScaleTransform(viewZoom, viewZoom)

        Dim fIW As Single = 1.0F / viewZoom

        Using penTrav As New Pen(Color.FromArgb(150, Color.LimeGreen), 1.5F / viewZoom)
            Using penBlock As New Pen(Color.FromArgb(80, Color.LightYellow), fIW)
                Using penInt As New Pen(Color.FromArgb(160, Color.DeepSkyBlue), 1.2F / viewZoom)
                    Using penExecuted As New Pen(Color.Red, 1.8F / viewZoom)
                        Using penMachine As New Pen(Color.White, 1.5F / viewZoom)
                            Using penHeatedCore As New Pen(Color.FromArgb(20, Color.White), 0.5F / viewZoom)

                                ' 1. Draw the physical boundary block (Bounding Box / Stock)
                                DrawBlock(g, penBlock, zOffset, zOffset + wingLength)

                                ' 2. Render all target path node vertices
                                For i As Integer = 1 To calculatedPath.Count - 1
                                    Dim p1 As GCodeStep = calculatedPath(i - 1)
                                    Dim p2 As GCodeStep = calculatedPath(i)

                                    ' Draw target programming moves (always shown green)
                                    g.DrawLine(penTrav, p1.Left, p2.Left)
                                    g.DrawLine(penTrav, p1.Right, p2.Right)

                                    ' Executed sections of the intersection path are drawn red
                                    If i <= executedIndex Then
                                        g.DrawLine(penExecuted, p1.IntLeft, p2.IntLeft)
                                        g.DrawLine(penExecuted, p1.IntRight, p2.IntRight)
                                    Else
                                        g.DrawLine(penInt, p1.IntLeft, p2.IntLeft)
                                        g.DrawLine(penInt, p1.IntRight, p2.IntRight)
                                    End If
                                Next

                                ' 4. Fill the internal heated spaces up to executedIndex
                                If executedIndex > 0 Then
                                    ' Skip steps on large paths while streaming
                                    Dim renderStep As Integer = If(isStreaming AndAlso calculatedPath.Count > 2000, dynDrawStep, 1)
                                    Dim loopLimit As Integer = Math.Min(executedIndex, calculatedPath.Count - 1)

                                    For i As Integer = 0 To loopLimit Step (renderStep * 5)
                                        Dim p As GCodeStep = calculatedPath(i)
                                        g.DrawLine(penHeatedCore, p.IntLeft, p.IntRight)
                                    Next
                                End If

                                ' 5. Draw current machine wire position
                                Dim mL As PointF = Project3D(currentMachineX, currentMachineY, 0)
                                Dim mR As PointF = Project3D(currentMachineA, currentMachineZ, wireLength)
                                g.DrawLine(penMachine, mL, mR)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps two velocities to a translucent colour by their asymmetry. Example: 2 and 1 give
    ''' asymmetry 0.5, so red 128 and blue 128 (CInt rounds 127.5 to even). A combined value below
    ''' 0.001 returns faint white.
    ''' </summary>
    Private Function GetSpeedColor(dG As Double, dD As Double) As Color
        ' Calculate frame velocities (Micro-steps per tick)
        If dG + dD < 0.001 Then Return Color.FromArgb(30, Color.White)

        Dim maxVel As Double = Math.Max(dG, dD)
        Dim minVel As Double = Math.Min(dG, dD)

        ' Normalize asymmetry: 0.0 means perfectly straight, 1.0 means max turning
        Dim asymmetry As Double = 0.0
        If maxVel > 0 Then
            asymmetry = (maxVel - minVel) / maxVel
        End If

        ' Interpolate color: asymmetric (Red) to symmetric (Blue)
        Dim rVal As Integer = CInt(255 * asymmetry)
        Dim bVal As Integer = CInt(255 * (1.0 - asymmetry))
        Dim gVal As Integer = 100 ' Mild green accent for readable contrast

        Return Color.FromArgb(40, rVal, gVal, bVal)
    End Function

    ''' <summary>
    ''' Runs only when connected and not streaming. Byte 24 resets the controller first, and the 50
    ''' ms wait gives it time before the G10 line. G10 L20 P1 makes the current position zero on all
    ''' four axes in the first work coordinate system. The "?" requests a status report so the DRO
    ''' and the preview refresh at once.
    ''' </summary>
    Private Sub btSetZero_Click(sender As Object, e As EventArgs) Handles btSetZero.Click
        If serialCard.IsOpen And isStreaming = False Then
            serialCard.Write(Chr(24))
            System.Threading.Thread.Sleep(50)
            ' Set work zero on all axes
            serialCard.Write("G10 L20 P1 X0 Y0 Z0 A0" & vbLf)
            rtbConsole.AppendText("G10 L20 P1 X0 Y0 Z0 A0" & vbLf)

            ' --- Visual reset ---
            ' Wipe out the internal variables holding the old cached heat path map
            currentMachineX = 0
            currentMachineY = 0
            currentMachineA = 0
            currentMachineZ = 0
            ' Clears the red progress trace.
            executedIndex = 0

            serialCard.Write("?")

            rtbConsole.AppendText(My.Resources.Resource.softReset & vbCrLf)
            pic3d.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Fires only once a jog button has been held for the tmrJog interval (600 ms). The continuous
    ''' jog is one relative move of LONG_CLICK_THRESHOLD (500) times the direction at feedRate.
    ''' Releasing the button then sends a feed hold through EndJog.
    ''' </summary>
    Private Sub tmrJog_Tick(sender As Object, e As EventArgs) Handles tmrJog.Tick
        ' 1. Mark that we are now in a continuous state
        tmrJog.Stop()
        isContinuous = True
        ' 2. Execute a long move in the requested direction
        SendJog(currentAxis, (LONG_CLICK_THRESHOLD * currentDirection), CInt(feedRate))
    End Sub

    ''' <summary>
    ''' Builds a "$J=" jog line in relative millimetres with invariant formatting, so decimals
    ''' always use a dot. Example: axis "X", distance -10 and speed 300 give "$J=G91 G21 X-10.000
    ''' F300". Any exception, including a failed write, is swallowed.
    ''' </summary>
    Private Sub SendJog(axis As String, distance As Double, speed As Integer)
        Try
            Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
            Dim move As String = ""

            ' Handle composite YZ (V-Wing) or XA (Straight) axes
            If axis = "YZ" Then
                Dim angleRad As Double = verticalAngle * (Math.PI / 180.0)
                ' For YZ, Y and Z move by the distance and X and A by distance·tan(angle).
                ' Example: 10° and a distance of 10 give 1.763 on X and A.
                Dim deltaRearZ As Double = distance * Math.Tan(angleRad)

                move = String.Format(ci, "Y{0:F3} Z{0:F3} X{1:F3} A{1:F3}", distance, deltaRearZ)
            ElseIf axis = "XA" Then
                ' XA moves both carriages the same distance along X and A.
                move = String.Format(ci, "X{0:F3} A{0:F3}", distance)
            Else
                ' Standard single axis jogging (X, Y, A, or Z)
                move = String.Format(ci, "{0}{1:F3}", axis, distance)
            End If

            ' Execute Jog command
            Dim jogCmd As String = String.Format(ci, "$J=G91 G21 {0} F{1}", move, speed)

            If serialCard.IsOpen Then
                serialCard.Write(jogCmd & vbLf)
                rtbConsole.AppendText("Jog: " & jogCmd & vbCrLf)
            End If
        Catch ex As Exception
            ' Silent catch
        End Try
    End Sub

    ''' <summary>
    ''' Example: "G1 X1,5_G1 Y2" is sent as "G1 X1.5" and "G1 Y2". Each piece goes out at once,
    ''' without waiting for an 'ok'.
    ''' </summary>
    Private Sub btSend_Click(sender As Object, e As EventArgs) Handles btSend.Click
        If Not serialCard.IsOpen Then
            MessageBox.Show(My.Resources.Resource.ConnectFirst_)
            Return
        End If

        Dim rawCommands As String = txtCommand.Text.Trim()
        If String.IsNullOrEmpty(rawCommands) Then Return

        Try
            ' 1. Split the text box input based on line terminators or underscores
            Dim commandsToRun As String() = rawCommands.Split(New String() {vbCrLf, vbLf, vbCr, "_"}, StringSplitOptions.RemoveEmptyEntries)

            ' 2. Process each extracted command sequentially
            For Each rawCmd In commandsToRun
                Dim cleanCmd As String = rawCmd.Trim().Replace(",", ".")
                If String.IsNullOrEmpty(cleanCmd) Then Continue For

                ' Pass directly down to the serial buffer
                serialCard.Write(cleanCmd & vbLf)
                rtbConsole.AppendText("-> " & cleanCmd & vbCrLf)
            Next

            ' 3. Clear input box and reset focus when finished
            txtCommand.Clear()
            txtCommand.Focus()
        Catch ex As Exception
            MessageBox.Show(My.Resources.Resource.ErrorStreamingMultiLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ignored while another jog or a stream is running, so one press sends at most one jog. A
    ''' release before the timer fires becomes a single step of jogStep in EndJog.
    ''' </summary>
    Private Sub StartJog(axis As String, direction As Integer)
        If isJogging = False And isStreaming = False Then
            isJogging = True
            currentAxis = axis
            currentDirection = direction
            isContinuous = False

            ' Start timer: 600ms threshold. If they release before this, we do a Step Jog.
            tmrJog.Interval = 600
            tmrJog.Start()
            If serialCard.IsOpen Then
                tmrStatus.Start() ' Start status polling as soon as the button is pushed, to establish baseline
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called by every jog button's MouseUp. A short press sends one step jog of jogStep. A long
    ''' press sends the real-time '!' feed hold, followed by a 20 ms pause that blocks the UI
    ''' thread.
    ''' </summary>
    Private Sub EndJog()
        If isStreaming Then Exit Sub

        tmrJog.Stop() ' Kill the timer instantly

        If isContinuous Then
            ' --- LONG PRESS ENDED: Stop motors instantly ---
            If serialCard.IsOpen Then
                serialCard.Write("!")
                ' released by user
                System.Threading.Thread.Sleep(20)
            End If
        Else
            SendJog(currentAxis, (jogStep * currentDirection), CInt(feedRate))
        End If

        ' Reset flags
        'direction And speed not need, set at start of StartJog
        isContinuous = False
        isJogging = False
    End Sub

    ' --- Jog Button Handlers ---
    Private Sub btXplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXplus.MouseDown
        StartJog("X", 1)
    End Sub

    Private Sub btXminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXminus.MouseDown
        StartJog("X", -1)
    End Sub

    Private Sub btXplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXplus.MouseUp
        EndJog()
    End Sub

    Private Sub btXminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXminus.MouseUp
        EndJog()
    End Sub

    Private Sub btYplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYplus.MouseDown
        StartJog("Y", 1)
    End Sub

    Private Sub btYminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYminus.MouseDown
        StartJog("Y", -1)
    End Sub

    Private Sub btYplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYplus.MouseUp
        EndJog()
    End Sub

    Private Sub btYminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYminus.MouseUp
        EndJog()
    End Sub

    Private Sub btAplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btAplus.MouseDown
        StartJog("A", 1)
    End Sub

    Private Sub btAminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btAminus.MouseDown
        StartJog("A", -1)
    End Sub

    Private Sub btAplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btAplus.MouseUp
        EndJog()
    End Sub

    Private Sub btAminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btAminus.MouseUp
        EndJog()
    End Sub

    Private Sub btZplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btZplus.MouseDown
        StartJog("Z", 1)
    End Sub

    Private Sub btZminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btZminus.MouseDown
        StartJog("Z", -1)
    End Sub

    Private Sub btZplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btZplus.MouseUp
        EndJog()
    End Sub

    Private Sub btZminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btZminus.MouseUp
        EndJog()
    End Sub

    Private Sub btXAplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXAplus.MouseDown
        StartJog("XA", 1)
    End Sub

    Private Sub btXAplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXAplus.MouseUp
        EndJog()
    End Sub

    Private Sub btXAminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btXAminus.MouseDown
        StartJog("XA", -1)
    End Sub

    Private Sub btXAminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btXAminus.MouseUp
        EndJog()
    End Sub

    Private Sub btYZplus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYZplus.MouseDown
        StartJog("YZ", 1)
    End Sub

    Private Sub btYZplus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYZplus.MouseUp
        EndJog()
    End Sub

    Private Sub btYZminus_MouseDown(sender As Object, e As MouseEventArgs) Handles btYZminus.MouseDown
        StartJog("YZ", -1)
    End Sub

    Private Sub btYZminus_MouseUp(sender As Object, e As MouseEventArgs) Handles btYZminus.MouseUp
        EndJog()
    End Sub

    ''' <summary>
    ''' A negative or unreadable entry keeps the previous step.
    ''' </summary>
    Private Sub txtDistance_TextChanged(sender As Object, e As EventArgs) Handles txtDistance.TextChanged
        ' Parse the jog distance
        Dim parsedValue As Double
        If Double.TryParse(txtDistance.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, parsedValue) Then
            If parsedValue >= 0 Then jogStep = parsedValue
        End If
    End Sub

    ''' <summary>
    ''' 0 or an unreadable value falls back to 100. feedOverride lets the copy into txtFeed pass the
    ''' streaming guard in txtFeed_TextChanged once, so a jog feed change is sent as an F word even
    ''' during a run.
    ''' </summary>
    Private Sub txtFeedrate_TextChanged(sender As Object, e As EventArgs) Handles txtFeedrate.TextChanged
        'Toolbox Jogging speed
        feedRate = ParseInput(txtFeedrate.Text)
        If feedRate <= 0 Then feedRate = 100 ' Safety default

        ' --- 1. SYNC TO MACHINE ---
        ' The feed box forwards the F word to the CNC so the next line uses the right speed
        Try
            feedOverride = True
            txtFeed.Text = txtFeedrate.Text
        Catch ex As Exception
            ' If connection isn't open, data is safely stored in feedRate variable
        End Try

    End Sub

    ''' <summary>
    ''' An absolute G1 move back to work zero, then G91 again, which leaves the controller in the
    ''' relative mode set at connect. Integer.TryParse sets speed to 0 when it fails (for example on
    ''' "300.5"), and the next line restores 1500.
    ''' </summary>
    Private Sub btGotoZero_Click(sender As Object, e As EventArgs) Handles btGotoZero.Click
        ' If idle and connected, move to new stock 0 physically
        If serialCard.IsOpen = True And isStreaming = False Then
            ' Parse speed directly from the configuration text box with an immediate default fallback
            Dim speed As Integer = 1500
            Integer.TryParse(txtFeedrate.Text, speed)
            If speed <= 0 Then speed = 1500

            Try
                ' Enforce absolute positioning mode to return safely back to geometric origin (0,0,0,0)
                Dim moveCmd As String = String.Format(Globalization.CultureInfo.InvariantCulture, "G90 G1 X0 Y0 Z0 A0 F{0}", speed)

                serialCard.Write(moveCmd & vbLf)

                ' Restore relative movement mode immediately
                serialCard.Write("G91" & vbLf)
                rtbConsole.AppendText(My.Resources.Resource.gotoStock0 & vbCrLf)
            Catch ex As Exception
                rtbConsole.AppendText(My.Resources.Resource.ErrorGotoZero & ex.Message & vbCrLf)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only valid integers are used. The value is clamped to 0–1000 and sent at once as an S word
    ''' while the heater is on. Example: 1200 sends S1000.
    ''' </summary>
    Private Sub txtHotWire_TextChanged(sender As Object, e As EventArgs) Handles txtHotWire.TextChanged
        Dim parsedValue As Integer
        If Integer.TryParse(txtHotWire.Text, parsedValue) Then
            ' Clamp config entries directly into safe machine bounds
            currentSValue = Math.Max(0, Math.Min(parsedValue, 1000))
            ' Real-time update running tweak
            If isHeaterOn AndAlso serialCard.IsOpen Then serialCard.Write("S" & currentSValue & vbLf)
        End If
    End Sub

    ''' <summary>
    ''' Toggles between M3 S&lt;value&gt; and M5. A non-numeric entry gives S0.
    ''' </summary>
    Private Sub btHotWire_Click(sender As Object, e As EventArgs) Handles btHotWire.Click
        If Not serialCard.IsOpen Then Return

        ' Parse heater value from the text box
        Dim heaterValue As Integer = 0
        Integer.TryParse(txtHotWire.Text, heaterValue)

        If Not isHeaterOn Then
            ' Turn heater on
            serialCard.Write("M3 S" & heaterValue & vbLf)
            rtbConsole.AppendText("heater on M3 S" & heaterValue & vbLf)
            btHotWire.Text = My.Resources.Resource.StopHeater
            btHotWire.BackColor = Color.Red
            isHeaterOn = True
        Else
            ' Turn heater off
            serialCard.Write("M5" & vbLf)
            rtbConsole.AppendText(My.Resources.Resource.StopHeater & "M5" & vbLf)
            btHotWire.Text = My.Resources.Resource.StartHeater
            btHotWire.BackColor = SystemColors.Control ' Reset to Windows Default Button Color
            isHeaterOn = False
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread and re-invokes itself on the UI thread. isHeaterOn is set
    ''' before txtHotWire.Text changes. Setting that text fires txtHotWire_TextChanged, which writes
    ''' an S word whenever the heater flag is on and the port is open.
    ''' </summary>
    Private Sub UpdateHeaterUI(isHeated As Boolean, Optional sValue As String = "")
        ' Marshal to the UI thread if needed
        If Me.InvokeRequired Then
            Me.Invoke(Sub() UpdateHeaterUI(isHeated, sValue))
            Return
        End If

        ' Update core state tracker logic
        isHeaterOn = isHeated

        If isHeated Then
            ' Enforce button interface logic toggles
            btHotWire.Text = My.Resources.Resource.StopHeater
            btHotWire.BackColor = Color.OrangeRed

            If Not String.IsNullOrEmpty(sValue) Then
                txtHotWire.Text = sValue
                Integer.TryParse(sValue, currentSValue)
            End If
        Else
            ' Revert interface back to standard state visuals
            btHotWire.Text = My.Resources.Resource.StartHeater
            btHotWire.BackColor = SystemColors.Control
        End If
    End Sub

    ' --- Streaming ---
    Private Sub SendNextLine()
        ' Check if the current list index has run past the very end
        If Not isStreaming OrElse currentLineIndex >= gcodeLines.Count Then
            isStreaming = False
            pic3d.Invalidate()
            Return
        End If

        Dim currentLine As String = gcodeLines(currentLineIndex).Trim()
        Dim cleanArgs As String = currentLine.ToUpper()

        ' Blank lines, '(' comments and '%' markers are skipped without being sent or waiting for
        ' a reply. Each skipped line adds one level of recursion.
        If String.IsNullOrEmpty(currentLine) OrElse currentLine.StartsWith("(") OrElse currentLine.StartsWith("%") Then
            currentLineIndex += 1
            SendNextLine()
            Return
        End If

        Dim feedMatch As Match = Regex.Match(cleanArgs, "F([0-9.]+)")
        ' The displayed feed follows the program's F word. Setting txtFeed.Text fires
        ' txtFeed_TextChanged, which returns early while streaming unless feedOverride is set. The
        ' program's own F value is therefore not sent a second time.
        If feedMatch.Success Then
            Dim newFeed As String = feedMatch.Groups(1).Value
            ' Example: "G1 X10 F250.5" shows "250,5".
            txtFeed.Text = newFeed.Replace(".", ",") ' Matches comma/space setting if needed
        End If

        ' --- GCODE POWER INTERCEPTION ---
        If Regex.IsMatch(cleanArgs, "M[34](?!\d)") Then
            ' Extract S value if present (e.g., M3 S380)
            Dim sMatch As Match = Regex.Match(cleanArgs, "S(\d+)")
            ' The heater button follows M3/M4 lines in the program. The S value, when present, is
            ' copied into txtHotWire.
            UpdateHeaterUI(True, If(sMatch.Success, sMatch.Groups(1).Value, ""))
        ElseIf cleanArgs.Contains("S") AndAlso Not cleanArgs.Contains("G") Then
            ' Setting S alone while heater is already active
            Dim sMatch As Match = Regex.Match(cleanArgs, "S(\d+)")
            If sMatch.Success Then UpdateHeaterUI(True, sMatch.Groups(1).Value)
        ElseIf cleanArgs.Contains("M5") Then
            ' Heater off: the end of job is detected from the controller status
        ElseIf cleanArgs.Contains("M30") Then
            ' Cancel run session flags immediately so the node tracker isn't falsely derailed by polling queries
            isStreaming = False
        End If
        ' --- END INTERCEPTION ---

        ' --- ATTACH STEP PROGRESS ONLY FOR PHYSICAL MOVEMENTS ---
        ' Increment step path progression ONLY if it contains axis movement commands
        ' This prevents the highlight from skipping ahead when jumping over silent M or S codes
        If cleanArgs.IndexOfAny({"X"c, "Y"c, "A"c, "Z"c}) >= 0 Then
            currentMoveIndex += 1
        End If

        ' Send the line
        If serialCard.IsOpen Then
            ' Update UI to show which command was given
            If currentLineIndex Mod linesRefreshRate = 0 Then
                ' Running state indicator
                lbxGcode.SelectedIndex = currentLineIndex
            End If
            'send command to cnc
            serialCard.Write(currentLine.Replace(",", ".") & vbLf)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the SerialPort worker thread. Only ReadExisting happens here. All parsing runs later
    ''' on the UI thread through BeginInvoke, so serialBuffer, the streaming flags and the controls
    ''' are touched from one thread only. A chunk may end in the middle of a frame or a line; the
    ''' unfinished text stays in serialBuffer until a later chunk completes it.
    ''' </summary>
    Private Sub serialCard_DataReceived(sender As Object, e As System.IO.Ports.SerialDataReceivedEventArgs) Handles serialCard.DataReceived
        ' Serial data receiver runs on the serial thread, not the main UI thread.
        ' BeginInvoke pushes a request to the main queue and immediately releases the serial thread.
        Try
            ' 1. Read the incoming data directly from the serial queue buffer
            Dim chunk As String = serialCard.ReadExisting()
            ' Hand the data chunk to the Main UI Thread
            BeginInvoke(Sub()
                            ' This code runs on the UI Thread queue
                            ' Wrap everything in a Try-Catch to guarantee a stray string doesn't crash the session
                            Try
                                ' 2. Append to the buffer
                                serialBuffer &= chunk  ' Shorthand equivalent for serialBuffer = serialBuffer & chunk

                                ' 3. LISTEN FOR STATUS FRAMES (Process '<...>' reports first so position updates run in real-time)
                                While serialBuffer.Contains("<") AndAlso serialBuffer.Contains(">")
                                    ' A frame runs from the first '<' to the first '>'. Several
                                    ' status reports in one chunk are handled in arrival order.
                                    Dim startIdx As Integer = serialBuffer.IndexOf("<")
                                    Dim endIdx As Integer = serialBuffer.IndexOf(">")

                                    If endIdx > startIdx Then
                                        Dim statusFrame As String = serialBuffer.Substring(startIdx, (endIdx - startIdx) + 1)

                                        ParseFluidNCStatus(statusFrame)

                                        'Check for End Of Job Condition
                                        If statusFrame.Contains("Idle") AndAlso Not isStreaming Then
                                            ' Idle while not streaming, with the heater flag set,
                                            ' marks the end of a run. Only the UI state and the
                                            ' line index change here; nothing is sent to the
                                            ' controller. The currentLineIndex > 0 test keeps an
                                            ' idle report on a fresh connection from triggering
                                            ' this.
                                            If isHeaterOn AndAlso currentLineIndex > 0 Then
                                                ' Physical end of path reached by controller: heater off and reset the line index for a rerun
                                                UpdateHeaterUI(False, "")
                                                ' Add a prominent console log indicating the end of the job
                                                rtbConsole.AppendText(vbCrLf & My.Resources.Resource.EndOfJob & vbCrLf)
                                                currentLineIndex = 0
                                            End If
                                        End If

                                        ' Remove the evaluated frame from the buffer
                                        serialBuffer = serialBuffer.Remove(startIdx, (endIdx - startIdx) + 1)
                                    Else
                                        ' Safeguard against broken token overlaps; purge misaligned buffer excess
                                        serialBuffer = serialBuffer.Remove(0, endIdx + 1)
                                    End If
                                End While

                                ' 4. LISTEN FOR STREAM HANDSHAKE TOKENS ('ok' or 'error' response words)
                                While isStreaming
                                    Dim bufLower As String = serialBuffer.ToLower()
                                    Dim idxOk As Integer = bufLower.IndexOf("ok")
                                    Dim idxErr As Integer = bufLower.IndexOf("error")

                                    Dim targetIndex As Integer = -1
                                    Dim tokenLen As Integer = 0

                                    If idxOk >= 0 AndAlso (idxErr < 0 OrElse idxOk < idxErr) Then
                                        targetIndex = idxOk
                                        tokenLen = 2
                                    ElseIf idxErr >= 0 Then
                                        targetIndex = idxErr
                                        tokenLen = 5
                                    End If

                                    ' Each 'ok' or 'error' releases exactly one more line, so the
                                    ' number of unacknowledged lines stays at the preload count
                                    ' set in btRun_Click. An 'error' also advances, so a rejected
                                    ' line is passed over rather than resent. Answers are taken in
                                    ' order until none is left, as one chunk may hold several.
                                    If targetIndex >= 0 Then
                                        ' Clear the handshake tokens out of the buffer
                                        serialBuffer = serialBuffer.Remove(0, targetIndex + tokenLen)

                                        ' Dispatch the next line
                                        currentLineIndex += 1
                                        SendNextLine()
                                    Else
                                        Exit While
                                    End If
                                End While

                                ' 5. DISPLAY NORMAL TEXT STREAMS / CONSOLE ALERTS
                                If serialBuffer.Contains(vbCr) OrElse serialBuffer.Contains(vbLf) Then
                                    ' Everything up to the last line break is shown as one block.
                                    ' Text after it is a partial line and stays buffered.
                                    Dim lastBreakIdx As Integer = serialBuffer.LastIndexOfAny({ControlChars.Cr, ControlChars.Lf})
                                    Dim cleanText As String = Regex.Replace(serialBuffer.Substring(0, lastBreakIdx + 1), "(?im)^ok\r?(\n|$)", "").Trim()

                                    ' Do not dump raw individual 'ok' answers into the console, also when a block holds several answers
                                    If cleanText.Length > 0 AndAlso cleanText.ToLower() <> "ok" Then
                                        rtbConsole.AppendText(vbCrLf & cleanText)
                                        rtbConsole.SelectionStart = rtbConsole.TextLength
                                        rtbConsole.ScrollToCaret()
                                    End If

                                    ' Truncate the buffer
                                    serialBuffer = serialBuffer.Substring(lastBreakIdx + 1)
                                End If

                            Catch ex As Exception
                                ' Skip formatting errors silently to keep the tracking pipeline online
                            End Try
                        End Sub)
        Catch ex As Exception
            ' Ignore read access violations if the port drops instantaneously
        End Try
    End Sub

    ''' <summary>
    ''' The press time is stored in btStop_MouseDown. A press of 500 ms or more triggers the
    ''' emergency stop; a shorter press pauses, resumes or clears an alarm.
    ''' </summary>
    Private Sub btStop_MouseUp(sender As Object, e As MouseEventArgs) Handles btStop.MouseUp
        ' 1. Measure how long the mouse button was physically pushed down
        Dim downTimeMs As Double = (DateTime.Now - stopClickTime).TotalMilliseconds

        If downTimeMs >= LONG_CLICK_THRESHOLD Then
            ' ==========================================
            ' LONG PRESS (Hold for > 0.5s): EMERGENCY KILL
            ' ==========================================
            ExecuteEmergencyStop()
        Else
            ' ==========================================
            ' SHORT PRESS (Tap & Release < 0.5s)
            ' ==========================================
            ' 1. Clear pending Alarms if Idle. 2. Pause if Streaming. 3. Resume if Paused.
            ExecutePauseOrClear()
        End If

    End Sub

    ''' <summary>
    ''' The stream flag drops first, so later replies send no more lines. Byte 24 (Ctrl-X) is
    ''' written as a raw byte. Stopping tmrStatus is the sign ExecutePauseOrClear uses to recognise
    ''' this state afterwards.
    ''' </summary>
    Private Sub ExecuteEmergencyStop()
        ' Stop logical run execution path flags
        isStreaming = False
        tmrStatus.Stop()

        If serialCard.IsOpen Then
            Try
                ' --- Send the ASCII Control Code (Control + X) ---
                ' In FluidNC, byte 24 (0x18) instantly aborts movement, clears pending parsed queues,
                ' and forces the controller into an ALARM state.
                Dim softResetByte As Byte() = {24}
                serialCard.Write(softResetByte, 0, 1)

                ' Flush local incoming serial chunks and leftover un-executed tasks
                serialCard.DiscardInBuffer()
                serialCard.DiscardOutBuffer()

                ' Backup: switch the heater off
                serialCard.Write("M5" & vbLf)
                UpdateHeaterUI(False)
            Catch ex As Exception
                ' Tolerate serial port drops during lock commands
            End Try
        End If

        ' Restore the button text
        btStop.Text = "Pause/Stop"
        rtbConsole.AppendText(vbCrLf & My.Resources.Resource.EmergencySTOP & vbCrLf)
        ' Redraw the listbox and the 3D view
        lbxGcode.Invalidate()
        pic3d.Invalidate()
    End Sub

    ''' <summary>
    ''' One short press has three outcomes. A stopped timer with no stream is taken as the state
    ''' left by ExecuteEmergencyStop and is answered with $X. Otherwise '!' (feed hold) pauses a
    ''' stream and '~' (cycle start) resumes it. While paused, isStreaming is False, so replies
    ''' release no new lines until resume.
    ''' </summary>
    Private Sub ExecutePauseOrClear()
        If Not serialCard.IsOpen Then Return

        ' State 1: If controller is currently Locked/Stopped (Idle & Alarmed)
        If Not tmrStatus.Enabled AndAlso Not isStreaming Then
            ' 1. Send the explicit Unlock command
            serialCard.Write("$X" & vbLf)
            rtbConsole.AppendText(My.Resources.Resource.ClearAlarm & vbCrLf)

            ' 2. Reset button text
            btStop.Text = My.Resources.Resource.PauseStop

            ' 3. Restart the status polling so that coordinates update on-screen again
            tmrStatus.Start()

            Return
        End If

        ' State 2: If streaming is actively executing lines, it toggles to Pause
        If isStreaming Then
            ' Send real-time pause command instantly
            serialCard.Write("!")

            ' Flag state as paused
            isStreaming = False
            rtbConsole.AppendText(My.Resources.Resource.Pause & vbCrLf)

            ' Change button label to indicate the resume action is available
            btStop.Text = My.Resources.Resource._Resume

            ' Note: We do NOT stop tmrStatus here, so the GUI keeps updating
        Else
            ' State 3: If streaming is currently Paused, it resumes execution
            ' Send real-time resume command
            serialCard.Write("~")

            ' Flag state as actively running
            isStreaming = True
            rtbConsole.AppendText(My.Resources.Resource._Resume & vbCrLf)

            ' Restore button text
            btStop.Text = My.Resources.Resource.PauseStop

            ' Restart status polling timer if it happened to be suspended
            If Not tmrStatus.Enabled Then tmrStatus.Start()

            ' Resume sending G-code lines after the last one sent (an index of 0 was reset for a
            ' rerun at the end of a job)
            If currentLineIndex > 0 Then currentLineIndex += 1
            SendNextLine()
        End If

    End Sub

    Private Sub btStop_MouseDown(sender As Object, e As MouseEventArgs) Handles btStop.MouseDown
        ' Log when the button is pressed
        stopClickTime = DateTime.Now
    End Sub

    Private Sub txtWireLength_TextChanged(sender As Object, e As EventArgs) Handles txtWireLength.TextChanged
        Dim newVal As Double
        ' Use Double.TryParse to safely check if the input is a valid positive real number
        If Double.TryParse(txtWireLength.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, newVal) AndAlso newVal > 0 Then
            wireLength = newVal
            ' Visual feedback: restore white background when valid
            txtWireLength.BackColor = Color.White
            ' Immediately re-calculate and refresh the preview pathway cuts
            If gcodeLines.Count > 0 Then
                PrecomputePath()
                pic3d.Invalidate()
            End If
        Else
            ' Visual feedback: Show light red if value is invalid, text, or negative
            txtWireLength.BackColor = Color.MistyRose
        End If
    End Sub

    Private Sub txtWingLength_TextChanged(sender As Object, e As EventArgs) Handles txtWingLength.TextChanged
        Dim newVal As Double
        ' Use Double.TryParse to safely check if the input is a valid positive real number
        If Double.TryParse(txtWingLength.Text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, newVal) AndAlso newVal > 0 Then
            wingLength = newVal
            ' Visual feedback: restore white background when valid
            txtWingLength.BackColor = Color.White
            ' Immediately re-calculate and refresh the preview pathway cuts
            If gcodeLines.Count > 0 Then
                PrecomputePath()
                pic3d.Invalidate()
            End If
        Else
            ' Visual feedback: Show light red if value is invalid, text, or negative
            txtWingLength.BackColor = Color.MistyRose
        End If
    End Sub


    ' Helper function to parse a text box value as a double
    Private Function GetSafeDouble(txt As TextBox) As Double
        ' Parses with the current thread culture after turning dots into commas.
        Dim parsedValue As Double = 0.0
        If Double.TryParse(txt.Text.Replace(".", ","), parsedValue) Then
            Return parsedValue
        End If
        Return 0.0
    End Function

    ''' <summary>
    ''' Outside ±45° the angle is treated as 0 and the box turns orange. A valid non-zero angle is
    ''' shown in light red because YZ jogs then also move X and A.
    ''' </summary>
    Private Sub txtVerticalAngle_TextChanged(sender As Object, e As EventArgs) Handles txtVerticalAngle.TextChanged
        Dim angleVal As Double = ParseInput(txtVerticalAngle.Text)

        ' Safety Limit: +/- 45 degrees for a 4-axis wire bow
        If angleVal < -45 OrElse angleVal > 45 Then
            txtVerticalAngle.BackColor = Color.Orange 'warning - not to much..
            verticalAngle = 0
        Else
            If Math.Abs(angleVal) > 0.0001 Then
                txtVerticalAngle.BackColor = Color.MistyRose
            Else
                txtVerticalAngle.BackColor = Color.White
            End If
            verticalAngle = angleVal
        End If
    End Sub

    ''' <summary>
    ''' Accepts comma or dot decimals. Example: "12,5" gives 12.5; a failed parse gives 0.
    ''' </summary>
    Private Function ParseInput(txt As String) As Double
        Dim parsedValue As Double = 0.0
        ' Standardize culture settings to safely read commas or decimal points cross-platform
        If Double.TryParse(txt.Replace(",", ".").Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If
        Return 0.0
    End Function

    ' --------------------------------------------------------
    ' --- SWAP GCODE ---
    ' --------------------------------------------------------
    Private Function SwapGCodeAxes(lines As List(Of String)) As List(Of String)
        Dim newLines As New List(Of String)
        ' Regex: Capture Axis letter (X, Y, Z, A) and the following number
        Dim pattern As String = "([XAYZ])([-+]?\d*\.?\d+)"

        For Each line In lines
            ' We use a MatchEvaluator (lambda function) to process each match individually
            Dim newLine As String = Regex.Replace(line, pattern, Function(m)
                                                                     Dim axis As String = m.Groups(1).Value
                                                                     Dim number As String = m.Groups(2).Value

                                                                     ' Map the axes: X->A, A->X, Y->Z, Z->Y
                                                                     Select Case axis
                                                                         Case "X"
                                                                             Return "A" & number
                                                                         Case "A"
                                                                             Return "X" & number
                                                                         Case "Y"
                                                                             Return "Z" & number
                                                                         Case "Z"
                                                                             Return "Y" & number
                                                                         Case Else
                                                                             Return m.Value
                                                                     End Select
                                                                 End Function)
            newLines.Add(newLine)
        Next
        Return newLines
    End Function

    Private Sub menuOpen_Click(sender As Object, e As EventArgs) Handles menuOpen.Click
        ' Load the G-code file as is
        LoadGcodeProcess(False)
    End Sub

    Private Sub menuOpenSwap_Click(sender As Object, e As EventArgs) Handles menuOpenSwap.Click
        ' Load the G-code file with axes swapped
        LoadGcodeProcess(True)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        Try
            Dim url As String = "https://www.tool-home.example/"
            If MessageBox.Show(versionNumber & " --> " & My.Resources.Resource.about_version, "WihoWi", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.OK Then
                Dim psi As New ProcessStartInfo(url) With {.UseShellExecute = True}
                Process.Start(psi)
            End If
        Catch ex As Exception
            MessageBox.Show(My.Resources.Resource.unableOpeningLink & ex.Message, My.Resources.Resource._Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles between EN and the installed Windows UI language; on an English Windows both choices
    ''' are EN. The new culture takes effect only after a restart, because the constructor sets it.
    ''' </summary>
    Private Sub LanguageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LanguageToolStripMenuItem.Click
        Try
            ' 1. Auto-detect the current Windows language (e.g., "EN", "FR")
            Dim windowsLanguage As String = System.Globalization.CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.ToUpper()

            ' 2. Toggle the language marker
            If language = "EN" Then
                language = windowsLanguage
            Else
                language = "EN"
            End If

            ' 3. Write the language preference immediately into the INI file
            Dim ini As IniFile = New IniFile(Application.StartupPath & "\config.ini")
            ini.Write("Settings", "Language", language)

            ' 4. Choose the message text
            Dim warningText As String
            If language = "FR" Then
                warningText = "L'application est maintenant configurée en Français. Veuillez redémarrer."
            ElseIf language = "EN" Then
                warningText = "Application is now set to English. Please restart."
            Else
                warningText = "Language set to " & language & ". Please restart / Langue réglée sur " & language & ". Veuillez redémarrer."
            End If

            ' 5. Display the message
            MessageBox.Show(warningText,
                    My.Resources.Resource.Language, MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The header must be read before PrecomputePath so the wire, wing and stock sizes are current.
    ''' executedIndex is cleared only after the new path exists.
    ''' </summary>
    Private Sub LoadGcodeProcess(doSwap As Boolean)
        ' File Dialog
        Dim ofd As New OpenFileDialog() With {
        .Filter = "Gcode Files (*.nc;*.gcode)|*.nc;*.gcode|All Files (*.*)|*.*"
    }

        If ofd.ShowDialog() = DialogResult.OK Then
            Dim lines As List(Of String) = File.ReadAllLines(ofd.FileName).ToList()

            If doSwap Then
                gcodeLines = SwapGCodeAxes(lines)
                rtbConsole.AppendText(My.Resources.Resource.LoadedwithSwap & vbCrLf)
            Else
                gcodeLines = lines
                rtbConsole.AppendText(My.Resources.Resource.Loaded_StandardGcode & vbCrLf)
            End If

            ' Clears out old menu items and reads fresh from the top of the new file.
            PopulateSpecialMovesMenu(gcodeLines)

            ' 1. Read coordinates from G-code header lines
            ParseGCodeHeader()

            ' 2. Pre-compute the absolute screen coordinate layout for the drawing engine
            PrecomputePath()

            executedIndex = 0 ' Clears the active cursor.

            ' Optimize list generation using BeginUpdate and EndUpdate
            lbxGcode.BeginUpdate()
            lbxGcode.Items.Clear()
            lbxGcode.Items.AddRange(gcodeLines.ToArray())
            lbxGcode.EndUpdate()
            currentLineIndex = 0
            currentMoveIndex = 0

            ' Force an immediate repaint so the 3D view displays the new path
            pic3d.Invalidate()
        End If
    End Sub

    '
    ' --- Special Move detection ---
    '
    Private Sub PopulateSpecialMovesMenu(lines As List(Of String))
        ' Clear any existing buttons from the menu
        menuSpecialMoves.DropDownItems.Clear()

        ' Reads comment lines between a line containing "SPECIAL MOVES" and the next line starting
        ' with "(---". Example: "(Home G1 X0 Y0)" becomes the item "Goto Home" with Tag "G1 X0
        ' Y0". A line with nothing before G1 gives splitIdx 0 and is skipped.
        Dim inSpecialMovesSection As Boolean = False

        ' Loop through the lines coming from the file
        For Each line As String In lines
            Dim cleanLine As String = line.Trim()

            ' Wait until we find the start of the custom moves section
            If cleanLine.Contains("SPECIAL MOVES") Then
                inSpecialMovesSection = True
                Continue For
            End If

            ' If we are inside the special moves section...
            If inSpecialMovesSection Then
                ' This horizontal breaker ends the special move menu readings
                If cleanLine.StartsWith("(---") Then
                    inSpecialMovesSection = False
                    Exit For
                End If

                ' Look for comment lines containing 'G1' move tokens
                If cleanLine.StartsWith("(") AndAlso cleanLine.Contains("G1") Then

                    Try
                        Dim cleanCmd As String = cleanLine.Trim("("c, ")"c).Trim()
                        ' Split label and payload segments
                        Dim splitIdx As Integer = cleanCmd.IndexOf("G1", StringComparison.OrdinalIgnoreCase)

                        If splitIdx > 0 Then
                            Dim moveName As String = cleanCmd.Substring(0, splitIdx).Trim()
                            Dim moveCommand As String = cleanCmd.Substring(splitIdx).Trim()

                            ' Create a dynamically generated dropdown menu item
                            Dim newMoveItem As New ToolStripMenuItem("Goto " & moveName)

                            ' Cache the full GCode string inside its Tag property
                            newMoveItem.Tag = moveCommand

                            ' Attach the click handler
                            AddHandler newMoveItem.Click, AddressOf SpecialMoveItem_Click

                            ' Add it to the menu
                            menuSpecialMoves.DropDownItems.Add(newMoveItem)
                        End If
                    Catch
                        ' Silently skip lines whose comment format deviates from expectations
                    End Try
                End If
            End If
        Next
    End Sub


    ' --- Special move menu items ---
    Private Sub SpecialMoveItem_Click(sender As Object, e As EventArgs)
        Dim clickedItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Dim actionCommand As String = clickedItem.Tag.ToString()

        ' The move is only placed in txtCommand and nothing moves until Send is pressed. "_" is
        ' the separator btSend_Click splits on. G21 G90 is written at once, so the queued
        ' coordinates are taken as absolute millimetres.
        If Not String.IsNullOrEmpty(actionCommand) Then
            ' Check if the text box is currently empty
            If txtCommand.Text = "" Then
                ' If empty, just drop the command payload in
                txtCommand.Text = actionCommand
            Else
                ' If it already has text, append the command payload using the _ separator
                txtCommand.Text &= "_" & actionCommand
            End If

            ' Special moves must be supervised; switch to absolute millimetre mode
            Try
                serialCard.Write("G21 G90" & vbLf)
            Catch
            End Try

            rtbConsole.AppendText(My.Resources.Resource.ExecutingSpecialMove & clickedItem.Text & "]: " & actionCommand & vbCrLf)
        End If
    End Sub

    Private Sub btOpenFile_Click(sender As Object, e As EventArgs)
        LoadGcodeProcess(False)
    End Sub

    ''' <summary>
    ''' Example: "(Home G1 X0)" copies "Home G1 X0". A line without a bracket pair is copied whole.
    ''' </summary>
    Private Sub lbxGcode_DoubleClick(sender As Object, e As EventArgs) Handles lbxGcode.DoubleClick
        ' 1. Check that an actual item is selected
        If lbxGcode.SelectedItem IsNot Nothing Then
            Dim selectedText As String = lbxGcode.SelectedItem.ToString()

            ' 2. Extract whatever string sits between parentheses ()
            Dim extractedComment As String = selectedText ' Uses full line as default fallback

            If selectedText.Contains("(") AndAlso selectedText.Contains(")") Then
                Dim openIdx As Integer = selectedText.IndexOf("(") + 1
                Dim closeIdx As Integer = selectedText.LastIndexOf(")")

                ' Verify that the closing bracket actually comes after the opening one
                If closeIdx > openIdx Then
                    extractedComment = selectedText.Substring(openIdx, closeIdx - openIdx).Trim()
                End If
            End If

            ' 3. Copy the extracted string to the clipboard
            Try
                Clipboard.SetText(extractedComment)
            Catch ex As Exception
                ' Ignore clipboard failures
            End Try
        End If
    End Sub

    ''' <summary>
    ''' feedOverride is cleared only after a successful write. With the port closed it stays set
    ''' until the next send.
    ''' </summary>
    Private Sub txtFeed_TextChanged(sender As Object, e As EventArgs) Handles txtFeed.TextChanged
        ' 1. Immediate exit if the program is running, unless changed by user
        If isStreaming And Not feedOverride Then Exit Sub

        ' 2. Convert comma to dot
        Dim rawValue As String = txtFeed.Text.Replace(",", ".")

        ' 3. Directly send the formatted G-code to the serial port immediately
        Try
            If serialCard IsNot Nothing AndAlso serialCard.IsOpen Then
                serialCard.Write("F" & rawValue & vbLf)
                feedOverride = False
            End If
        Catch ex As Exception
            ' Handle connection anomalies silently
        End Try
    End Sub

    ''' <summary>
    ''' Fits the whole path in the view. Only the carriage ends (Left, Right) are measured. The
    ''' foam-face points lie between them whenever the wing is no longer than the wire.
    ''' </summary>
    Private Sub btFind_Click(sender As Object, e As EventArgs) Handles btFind.Click
        If calculatedPath Is Nothing OrElse calculatedPath.Count = 0 Then Return

        ' Initialize bounding box extremes
        Dim minX As Single = Single.MaxValue
        Dim maxX As Single = Single.MinValue
        Dim minY As Single = Single.MaxValue
        Dim maxY As Single = Single.MinValue

        ' Iterate through computed screen-space projection points
        For Each pathStep In calculatedPath
            ' We check both outer boundaries of the wire path
            Dim pointsToCheck() As PointF = {pathStep.Left, pathStep.Right}

            For Each p In pointsToCheck
                minX = Math.Min(minX, p.X)
                maxX = Math.Max(maxX, p.X)
                minY = Math.Min(minY, p.Y)
                maxY = Math.Max(maxY, p.Y)
            Next
        Next

        ' Calculate required dimensions including a 20% safety margin
        ' This ensures the block is not hugging the very edge of the view
        Dim marginRatio As Single = 1.2F
        ' With a 1.2 ratio the path fills about 83% (1/1.2) of the limiting dimension.
        Dim pathWidth As Single = (maxX - minX) * marginRatio
        Dim pathHeight As Single = (maxY - minY) * marginRatio

        ' Safety check to avoid division by zero errors if coordinates collapse
        If pathWidth > 0 And pathHeight > 0 Then
            ' Calculate required zoom scale to fit both dimensions
            Dim zoomX As Single = pic3d.Width / pathWidth
            Dim zoomY As Single = pic3d.Height / pathHeight

            ' Choose the smallest zoom so the entire block fits inside the view
            viewZoom = Math.Min(zoomX, zoomY)
        End If

        ' Calculate the geometric center of the bounding box
        Dim centerX As Single = (minX + maxX) / 2.0F
        Dim centerY As Single = (minY + maxY) / 2.0F

        ' Center the projection in the view
        viewOffset = New PointF(-centerX * viewZoom, -centerY * viewZoom)

        ' Force an immediate repaint
        pic3d.Invalidate()
    End Sub

    ''' <summary>
    ''' Async, so the 8 s wait for the board to boot does not freeze the form. tmrStatus is stopped
    ''' before closing so no "?" is written to a closed port.
    ''' </summary>
    Private Async Sub btConnect_Click(sender As Object, e As EventArgs) Handles btConnect.Click
        If serialCard.IsOpen Then
            ' Stop the status polling loop before closing to prevent access violations
            tmrStatus.Stop()
            serialCard.Close()
            btConnect.Text = My.Resources.Resource.Connect
            cbPorts.Enabled = True
        Else
            Try
                ' Validate port selection
                If cbPorts.SelectedIndex <> -1 Then
                    serialCard.PortName = cbPorts.SelectedItem.ToString()
                    serialCard.BaudRate = 115200
                    serialCard.DtrEnable = True
                    serialCard.RtsEnable = True

                    serialCard.Open()
                    btConnect.Text = My.Resources.Resource.Disconnect
                    cbPorts.Enabled = False
                    rtbConsole.AppendText(My.Resources.Resource.connectionDone & vbCrLf)

                    ' Wait for the motherboard to boot up and print its initial text banner
                    Await Task.Delay(8000)

                    ' The user can disconnect during the delay, so the port is checked again.
                    If serialCard.IsOpen Then
                        ' Set relative mode, millimetres and feed per minute
                        serialCard.Write(vbLf & "G91 G21 G94" & vbLf)
                        rtbConsole.AppendText("G91 G21 G94" & vbLf)

                        ' switch status polling
                        tmrStatus.Interval = 150
                        tmrStatus.Start()

                        ' Status polling "?" is sent automatically every 150ms via tmrStatus_Tick
                        ' This populates the text boxes automatically via ParseFluidNCStatus.
                        rtbConsole.AppendText(My.Resources.Resource.machineReady_ & vbCrLf)
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(My.Resources.Resource._Error & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One preview step. Left and Right are the projected carriage ends, and IntLeft and IntRight
    ''' the wire at the two foam faces. Real* holds the machine coordinates used to match status
    ''' reports, and CommandIndex the motion-line count.
    ''' </summary>
    Public Structure GCodeStep
        Public Left As PointF
        Public Right As PointF
        Public IntLeft As PointF
        Public IntRight As PointF
        Public RealX As Double
        Public RealY As Double
        Public RealA As Double
        Public RealZ As Double
        Public CommandIndex As Integer
    End Structure
End Class
