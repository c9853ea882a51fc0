''' <summary>
''' Stand-in for System.IO.Ports.SerialPort, compiled into the program only when it is not built
''' on Windows: Mono's port cannot open a pseudo-terminal and never raises DataReceived on Linux,
''' and the FluidNC board is a device that is not here. It has only the members the form calls;
''' its one port leads to FluidNCStandIn, whose answers raise DataReceived on its worker thread.
''' </summary>
Public Class SerialPort
    Public Event DataReceived As IO.Ports.SerialDataReceivedEventHandler

    Public Property PortName As String = "COM1"
    Public Property BaudRate As Integer = 9600
    Public Property DtrEnable As Boolean
    Public Property RtsEnable As Boolean

    Private board As FluidNCStandIn
    Private ReadOnly received As New Text.StringBuilder()

    Public Shared Function GetPortNames() As String()
        Return {FluidNCStandIn.PortName}
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return board IsNot Nothing
        End Get
    End Property

    Public Sub Open()
        If IsOpen Then Throw New InvalidOperationException("The port is already open.")
        If PortName <> FluidNCStandIn.PortName Then Throw New IO.IOException("The port '" & PortName & "' does not exist.")
        board = New FluidNCStandIn(AddressOf Receive)
    End Sub

    Public Sub Close()
        If board Is Nothing Then Return
        board.Dispose()
        board = Nothing
    End Sub

    Public Sub Write(text As String)
        If Not IsOpen Then Throw New InvalidOperationException("The port is closed.")
        board.Send(text)
    End Sub

    Public Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        Write(Text.Encoding.ASCII.GetString(buffer, offset, count))
    End Sub

    Public Function ReadExisting() As String
        SyncLock received
            Dim text As String = received.ToString()
            received.Clear()
            Return text
        End SyncLock
    End Function

    Public Sub DiscardInBuffer()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    ' Writes reach the board at once, so nothing waits to be discarded.
    Public Sub DiscardOutBuffer()
    End Sub

    Private Sub Receive(text As String)
        SyncLock received
            received.Append(text)
        End SyncLock
        ' The real event args have no public constructor, and the form's handler does not read them
        RaiseEvent DataReceived(Me, Nothing)
    End Sub
End Class
