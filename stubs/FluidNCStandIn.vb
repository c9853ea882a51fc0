Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Stand-in for the FluidNC controller board, a device that is not on this machine. It sits behind
''' the stand-in SerialPort and answers what it is sent as the board does: "ok" or "error:N" for
''' each line, a planner queue of QueueSize blocks whose "ok" waits while it is full, motion in
''' real time at the feed, status reports, feed hold, resume, reset and alarm.
''' </summary>
Friend Class FluidNCStandIn
    Implements IDisposable

    Public Const PortName As String = "FluidNC-standin"
    Private Const QueueSize As Integer = 16

    Private Class Block
        Public Target As Double()
        Public Feed As Double
        Public IsJog As Boolean
    End Class

    Private ReadOnly reply As Action(Of String)
    Private ReadOnly inbox As New Text.StringBuilder()
    Private ReadOnly worker As Threading.Thread
    Private stopped As Boolean = False

    ' Machine state, touched by the worker thread only. Axes are in the order X, Y, Z, A.
    Private position As Double() = {0, 0, 0, 0}
    Private planned As Double() = {0, 0, 0, 0} ' where the last queued block ends
    Private ReadOnly wco As Double() = {0, 0, 0, 0}
    Private ReadOnly queue As New Queue(Of Block)
    Private ReadOnly pendingLines As New Queue(Of String)
    Private ReadOnly lineBuffer As New Text.StringBuilder()
    Private absolute As Boolean = True
    Private feed As Double = 0
    Private spindleSpeed As Double = 0
    Private heaterOn As Boolean = False
    Private held As Boolean = False
    Private alarm As Boolean = False

    Public Sub New(reply As Action(Of String))
        Me.reply = reply
        worker = New Threading.Thread(AddressOf Run) With {.IsBackground = True}
        worker.Start()
    End Sub

    ''' <summary>Bytes from the host; they are handled in order on the worker thread.</summary>
    Public Sub Send(text As String)
        SyncLock inbox
            inbox.Append(text)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        stopped = True
        worker.Join(1000)
    End Sub

    Private Sub Run()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim last As Double = 0
        While Not stopped
            Dim received As String
            SyncLock inbox
                received = inbox.ToString()
                inbox.Clear()
            End SyncLock
            For Each c As Char In received
                Receive(c)
            Next
            Dim now As Double = clock.Elapsed.TotalSeconds
            Move(now - last)
            last = now
            ' A line waits while the planner queue is full, so its "ok" comes when a block is done.
            ' The answers of one pass reach the host together, as a port hands over all it has.
            Dim answers As String = ""
            While pendingLines.Count > 0 AndAlso queue.Count < QueueSize
                answers &= Execute(pendingLines.Dequeue()) & vbCrLf
            End While
            If answers <> "" Then reply(answers)
            Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>Real-time bytes act at once; other bytes gather into lines.</summary>
    Private Sub Receive(c As Char)
        Select Case c
            Case "?"c
                reply(Status() & vbCrLf)
            Case "!"c
                If queue.Count > 0 AndAlso queue.Peek().IsJog Then
                    ' A jog is cancelled where it stands
                    queue.Clear()
                    planned = CType(position.Clone(), Double())
                ElseIf queue.Count > 0 Then
                    held = True
                End If
            Case "~"c
                held = False
            Case ChrW(24)
                If queue.Count > 0 Then
                    alarm = True
                    reply("ALARM:3" & vbCrLf)
                End If
                queue.Clear()
                pendingLines.Clear()
                lineBuffer.Clear()
                held = False
                planned = CType(position.Clone(), Double())
            Case ControlChars.Lf
                pendingLines.Enqueue(lineBuffer.ToString())
                lineBuffer.Clear()
            Case ControlChars.Cr
            Case Else
                lineBuffer.Append(c)
        End Select
    End Sub

    ''' <summary>Runs one line and gives its answer.</summary>
    Private Function Execute(line As String) As String
        line = Regex.Replace(line, "\(.*?\)|;.*", "").Replace(" ", "").ToUpperInvariant()
        If line = "$X" Then
            alarm = False
            Return "ok"
        End If
        If alarm Then Return "error:9"
        Dim isJog As Boolean = line.StartsWith("$J=")
        If isJog Then line = line.Substring(3)
        If line.StartsWith("$") Then Return "error:3"

        Dim words As MatchCollection = Regex.Matches(line, "([A-Z])([^A-Z]*)")
        If words.Cast(Of Match).Sum(Function(w) w.Length) <> line.Length Then Return "error:1"

        Dim lineAbsolute As Boolean = absolute
        Dim lineFeed As Double = feed
        Dim isG10 As Boolean = False
        Dim axisValues As Double?() = {Nothing, Nothing, Nothing, Nothing}
        For Each w As Match In words
            Dim value As Double
            If Not Double.TryParse(w.Groups(2).Value, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return "error:2"
            ' G and M words are told apart by their number; the other letters by the letter alone
            Dim letter As String = w.Groups(1).Value
            Select Case If(letter = "G" OrElse letter = "M", letter & value.ToString(CultureInfo.InvariantCulture), letter)
                Case "G0", "G1", "G21", "G94", "M30", "L", "P"
                Case "G90"
                    lineAbsolute = True
                Case "G91"
                    lineAbsolute = False
                Case "G10"
                    isG10 = True
                Case "M3", "M4"
                    heaterOn = True
                Case "M5"
                    heaterOn = False
                Case "S"
                    spindleSpeed = value
                Case "F"
                    lineFeed = value
                Case "X", "Y", "Z", "A"
                    axisValues("XYZA".IndexOf(letter)) = value
                Case Else
                    Return "error:20"
            End Select
        Next
        ' A jog moves by its own G90/G91 and feed without changing the modal state
        If Not isJog Then
            absolute = lineAbsolute
            feed = lineFeed
        End If

        If isG10 Then
            ' G10 L20 P1: the current position reads as the given values
            For i As Integer = 0 To 3
                If axisValues(i).HasValue Then wco(i) = planned(i) - axisValues(i).Value
            Next
        ElseIf axisValues.Any(Function(v) v.HasValue) Then
            If lineFeed <= 0 Then Return "error:22"
            Dim target(3) As Double
            For i As Integer = 0 To 3
                target(i) = If(Not axisValues(i).HasValue, planned(i), If(lineAbsolute, axisValues(i).Value + wco(i), planned(i) + axisValues(i).Value))
            Next
            queue.Enqueue(New Block With {.Target = target, .Feed = lineFeed, .IsJog = isJog})
            planned = target
        End If
        Return "ok"
    End Function

    ''' <summary>Moves toward the queued targets for the given time, at each block's feed in mm/min.</summary>
    Private Sub Move(seconds As Double)
        While queue.Count > 0 AndAlso Not held AndAlso seconds > 0
            Dim b As Block = queue.Peek()
            Dim distance As Double = Math.Sqrt(Enumerable.Range(0, 4).Sum(Function(i) (b.Target(i) - position(i)) ^ 2))
            Dim reach As Double = b.Feed / 60 * seconds
            If reach >= distance Then
                position = CType(b.Target.Clone(), Double())
                queue.Dequeue()
                seconds -= distance / (b.Feed / 60)
            Else
                For i As Integer = 0 To 3
                    position(i) += (b.Target(i) - position(i)) * reach / distance
                Next
                seconds = 0
            End If
        End While
    End Sub

    Private Function Status() As String
        Dim state As String = If(alarm, "Alarm", If(queue.Count = 0, "Idle", If(held, "Hold", If(queue.Peek().IsJog, "Jog", "Run"))))
        Return String.Format(CultureInfo.InvariantCulture, "<{0}|MPos:{1}|WCO:{2}>", state,
                             String.Join(",", position.Select(Function(v) v.ToString("F3", CultureInfo.InvariantCulture))),
                             String.Join(",", wco.Select(Function(v) v.ToString("F3", CultureInfo.InvariantCulture))))
    End Function
End Class
