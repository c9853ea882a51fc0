Imports HoWiGS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives one GcodeStreamer window as a user would: presses its controls, pumps its message loop
''' while waiting, and answers its modal dialogs (message boxes and the open-file dialog).
''' </summary>
Friend Class Driver
    Implements IDisposable

    Public Shared ReadOnly ConfigPath As String = IO.Path.Combine(Application.StartupPath, "config.ini")
    Public Const SampleGcode As String =
        "(WIRE LENGTH: 810)" & vbLf & "(WING LENGTH: 790)" & vbLf & "(STOCK SIZE: 100 x 40)" & vbLf &
        "(MARGINS: X=5 Y_BOTTOM=3)" & vbLf & "(--- SPECIAL MOVES ---)" & vbLf & "(Home G1 X0 Y0 Z0 A0 F3000)" & vbLf &
        "(Lift G1 Y30 Z30 F3000)" & vbLf & "(---)" & vbLf & "G21 G90" & vbLf & "M3 S400" & vbLf &
        "G1 X10 Y5 Z5 A10 F3000" & vbLf & "G1 X20 Y5 Z4 A20" & vbLf & "G1 X20 Y0 Z0 A20" & vbLf & "G1 X0 Y0 Z0 A0" & vbLf &
        "M5" & vbLf & "M30" & vbLf

    Public ReadOnly Form As GcodeStreamer
    ''' <summary>The texts of the message boxes shown so far, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The button a message box is answered with.</summary>
    Public Answer As String = "OK"
    ''' <summary>The file the next open-file dialog picks.</summary>
    Public FileToOpen As String
    Private ReadOnly dialogTimer As New Timer With {.Interval = 50}

    Public Sub New(Optional config As String = Nothing)
        If IO.File.Exists(ConfigPath) Then IO.File.Delete(ConfigPath)
        If config IsNot Nothing Then IO.File.WriteAllText(ConfigPath, config)
        Form = New GcodeStreamer()
        Form.Show()
        AddHandler dialogTimer.Tick, AddressOf AnswerDialogs
        dialogTimer.Start()
    End Sub

    Public Function Ctl(Of T)(name As String) As T
        Return CType(GetType(GcodeStreamer).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
    End Function

    Public Function Field(Of T)(name As String) As T
        Return CType(GetType(GcodeStreamer).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
    End Function

    ''' <summary>Raises a protected On... event method of a control, such as OnMouseDown.</summary>
    Public Shared Sub Raise(target As Control, onMethod As String, e As EventArgs)
        GetType(Control).GetMethod(onMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub

    Public Shared Function Mouse(Optional x As Integer = 0, Optional y As Integer = 0, Optional delta As Integer = 0) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, x, y, delta)
    End Function

    ''' <summary>Pumps the window's messages until the condition holds; fails after the timeout.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional timeoutMs As Integer = 10000)
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(timeoutMs)
        While Not condition() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Assert.True(condition(), "Timed out waiting for: " & what)
    End Sub

    Public Sub Pump(ms As Integer)
        Dim deadline As DateTime = DateTime.Now.AddMilliseconds(ms)
        While DateTime.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>Scans, selects the first port and connects, then waits until the board is ready.</summary>
    Public Sub Connect()
        Ctl(Of Button)("btScan").PerformClick()
        Ctl(Of Button)("btConnect").PerformClick()
        WaitFor(Function() ConsoleText.Contains("Machine ready."), "the machine to be ready", 15000)
    End Sub

    ''' <summary>Types a command into the command box and presses Send.</summary>
    Public Sub Send(command As String)
        Ctl(Of TextBox)("txtCommand").Text = command
        Ctl(Of Button)("btSend").PerformClick()
    End Sub

    Public ReadOnly Property ConsoleText As String
        Get
            Return Ctl(Of RichTextBox)("rtbConsole").Text
        End Get
    End Property

    Private ReadOnly Property Port As Object
        Get
            Return GetType(GcodeStreamer).GetProperty("serialCard", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
        End Get
    End Property

    ''' <summary>A field of the controller stand-in behind the form's port.</summary>
    Public Function Board(Of T)(name As String) As T
        Dim standIn As Object = Port.GetType().GetField("board", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Port)
        Return CType(standIn.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(standIn), T)
    End Function

    ''' <summary>Holds the mouse button down on a control for the given time, pumping messages.</summary>
    Public Sub Press(name As String, ms As Integer)
        Dim target As Control = Ctl(Of Control)(name)
        Raise(target, "OnMouseDown", Mouse())
        Pump(ms)
        Raise(target, "OnMouseUp", Mouse())
    End Sub

    ''' <summary>Writes the sample program to a file and opens it through the File menu.</summary>
    Public Sub OpenSample(menuItem As String, Optional gcode As String = SampleGcode)
        FileToOpen = IO.Path.Combine(IO.Path.GetTempPath(), "howigs-test.nc")
        IO.File.WriteAllText(FileToOpen, gcode)
        Ctl(Of ToolStripMenuItem)(menuItem).PerformClick()
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToArray()
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim buttonText As String = Answer
            If text IsNot Nothing Then
                Messages.Add(CStr(text.GetValue(dialog)))
            Else
                ' The open-file dialog: type the name into its editable combo box, then press Open
                dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileToOpen
                buttonText = "Open"
            End If
            dialog.Controls.OfType(Of Button).First(Function(b) b.Text = buttonText).PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dialogTimer.Dispose()
        Port.GetType().GetMethod("Close").Invoke(Port, Nothing)
        If Not Form.IsDisposed Then Form.Close()
        If IO.File.Exists(ConfigPath) Then IO.File.Delete(ConfigPath)
    End Sub
End Class
