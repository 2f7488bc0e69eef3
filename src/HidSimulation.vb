' Plays back a list of 8-byte HID reports through the driver on a worker thread and reports start,
' progress and completion as events on the message window's thread by posting private messages to
' itself. Instance hands out one shared object; SimulationBegin waits for any earlier run, stores
' the list and starts SimulationThread, which opens the HID connection, sends each report, pauses
' after each release and then closes the connection. The percent field is written by the worker
' and read in WndProc. Status codes from VarioUltraInputEx are converted into text and raised as
' SimulationStatus.
Option Infer On

Imports Microsoft.WindowsCE.Forms


Public Class HidSimulation
    Inherits MessageWindow

#Region "Constant Definitions"
    ''' <summary>
    ''' Private message ids understood only by this window's WndProc.
    ''' </summary>
    Private Const MSG_HID_SIM_START As Integer = 32769
    Private Const MSG_HID_SIM_PROGRESS As Integer = 32770
    Private Const MSG_HID_SIM_DONE As Integer = 32771
#End Region

#Region "member variables"
    Private isRunning As Boolean = False
    Private thread As Threading.Thread

#End Region

#Region "Singleton"
    Private Shared ReadOnly [lock] As New Object()
    Private Shared _instance As HidSimulation = Nothing

    ''' <summary>
    ''' The object is created on first access and then returned by every later access.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As HidSimulation
        Get
            If _instance Is Nothing Then
                SyncLock [lock]
                    _instance = New HidSimulation()
                End SyncLock
            End If
            Return _instance
        End Get
    End Property
#End Region


#Region "Events"
    Public Event SimulationIsBegin()
    Public Event SimulationIsDone()
    Public Event SimulationStatus(ByVal msgID As Integer, ByVal msg As String)
    Public Event Progress(ByVal percent As Integer)
#End Region

#Region "constructor"
    Public Sub New()
        MyBase.New()
        ' Subscribing to a shared event keeps this instance reachable for as long as the handler
        ' stays attached.
        AddHandler VarioUltraInputEx.OnHidSimMessage, AddressOf Me.StatusMessageHandler

        hidKey = New NativeStructures.HID_KEY_PACKET
        hidKey.hdr.id = NativeConstants.DRV_EVENT_ID.EVID_BT_HID_SIM_KEY
        hidKey.hdr.time_stamp = Environment.TickCount
        ' An 8-byte report buffer (indices 0 to 7); SimulateKey replaces this array with each key
        ' sent.
        ReDim hidKey.keyData.report(7)

        hidCmd = New NativeStructures.HID_CMD
        hidCmd.hdr.id = NativeConstants.DRV_EVENT_ID.EVID_BT_HID_SIM_CMD
        hidCmd.hdr.time_stamp = Environment.TickCount
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property IsSimulationRunning() As Boolean
        Get
            Return isRunning
        End Get
    End Property

    ''' <summary>
    ''' Milliseconds to wait after each release report; replaced at the start of every run.
    ''' </summary>
    Private _simDelay As Integer = 40
#End Region


#Region "Public methods"

    ''' <summary>
    ''' Returns without doing anything when BrailleDisplayMode is not running or keys is Nothing.
    ''' The caller's list is used directly and is cleared when the run ends.
    ''' </summary>
    Public Sub SimulationBegin(ByRef keys As List(Of Byte()), Optional ByVal simDelay As Integer = 40)
        If Not BrailleDisplayMode.Running Then Return
        If keys Is Nothing Then Return
        ' The runs share their state, so a previous run ends before this one starts.
        If thread IsNot Nothing Then thread.Join()
        isRunning = True
        _simDelay = simDelay
        percent = 0
        keysBuffer = keys
        thread = New Threading.Thread(AddressOf SimulationThread)
        thread.Start()
    End Sub

    ''' <summary>
    ''' Order matters: begin is posted before connecting, and done only after the buffer is cleared,
    ''' isRunning is reset and the connection is closed.
    ''' </summary>
    Private Sub SimulationThread()
        Dim m As Message
        m = Message.Create(Me.Hwnd, MSG_HID_SIM_START, IntPtr.Zero, IntPtr.Zero)
        MessageWindow.PostMessage(m)

        StartHidConnection()
        SimulateKey(keysBuffer)
        ' Clearing also empties the list object the caller passed in.
        keysBuffer.Clear()
        keysBuffer = Nothing
        ' Resets isRunning on normal completion as well as after a stop request.
        SimulationStop()
        StopHidConnection()

        m = Message.Create(Me.Hwnd, MSG_HID_SIM_DONE, IntPtr.Zero, IntPtr.Zero)
        MessageWindow.PostMessage(m)
    End Sub

    Private Sub SimulateKey(ByRef keys As List(Of Byte()))
        If keys Is Nothing Then Return

        Dim key As Byte()
        Dim i As Integer = 1

        For Each key In keys
            ' Reports that are not exactly 8 bytes are skipped and do not advance i, while
            ' keys.Count still includes them; with 4 entries and one of 7 bytes, progress reaches
            ' 25, 50 and 75 but not 100.
            If key.Length = 8 Then
                hidKey.keyData.report = key
                Try
                    DriverAPI.SetStructVal(NativeConstants.IOCTL_BPD_BT_HID_KEY_SIM, hidKey)
                Catch ex As Exception
                End Try

                ' The division is done in floating point and the result is rounded when stored;
                ' with 3 keys, i = 1 gives 33.33 → 33 and i = 2 gives 66.67 → 67. A progress
                ' message is posted only when the value changes, and WndProc reads percent when it
                ' handles the message, so it may report a later value.
                percent = (i / keys.Count) * 100
                If percent <> lastPercent Then
                    Dim m As Message = Message.Create(Me.Hwnd, MSG_HID_SIM_PROGRESS, IntPtr.Zero, IntPtr.Zero)
                    MessageWindow.PostMessage(m)
                End If
                lastPercent = percent
                i += 1
                ' The pause and the stop check happen only after a release report, so a stop
                ' request takes effect at the next release and the remaining reports are not sent.
                If IsKeyRelease(key) Then
                    Threading.Thread.Sleep(_simDelay)
                    If Not isRunning Then Return
                End If
            End If
        Next
    End Sub

    Private Function IsKeyRelease(ByRef key As Byte()) As Boolean
        ' A report counts as a release when bytes 0 and 2 are both zero; the other bytes are not
        ' checked.
        If key(0) = 0 And key(2) = 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Only clears the flag; the worker notices it after its next release pause.
    ''' </summary>
    Public Sub SimulationStop()
        isRunning = False
    End Sub
#End Region

#Region "Private methods"
    Private lastPercent As Integer = 0
    Private percent As Integer = 0
    Private hidKey As NativeStructures.HID_KEY_PACKET
    Private hidCmd As NativeStructures.HID_CMD
    Private keysBuffer As List(Of Byte()) = Nothing

    ''' <summary>
    ''' Same driver call as StopHidConnection, with START_CONNECTION in place of STOP_CONNECTION.
    ''' </summary>
    Private Sub StartHidConnection()
        hidCmd.cmd_id = NativeStructures.HID_CMD_ID.START_CONNECTION
        Try
            DriverAPI.SetStructVal(NativeConstants.IOCTL_BPD_BT_HID_SIM_COMMAND, hidCmd)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StopHidConnection()
        hidCmd.cmd_id = NativeStructures.HID_CMD_ID.STOP_CONNECTION
        Try
            DriverAPI.SetStructVal(NativeConstants.IOCTL_BPD_BT_HID_SIM_COMMAND, hidCmd)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any code other than the three known ones is reported as "UNKNOWN MESSAGE ID"; the event is
    ''' raised on whatever thread raised OnHidSimMessage.
    ''' </summary>
    Private Sub StatusMessageHandler(ByVal msgID As Integer)
        Dim msg As String = String.Empty
        Select Case msgID
            Case NativeStructures.HID_MSG_ID.CONNECTING
                msg = "CONNECTING"
            Case NativeStructures.HID_MSG_ID.CONNECTION_ERROR
                msg = "CONNECTION ERROR"
            Case NativeStructures.HID_MSG_ID.CONNECTION_RETRY
                msg = "RETRY CONNECTING, PLEASE WAIT"
            Case Else
                msg = "UNKNOWN MESSAGE ID"
        End Select
        RaiseEvent SimulationStatus(msgID, msg)
    End Sub
#End Region

    Protected Overrides Sub WndProc(ByRef m As Message)

        Select Case m.Msg
            Case MSG_HID_SIM_START
                RaiseEvent SimulationIsBegin()
            Case MSG_HID_SIM_DONE
                RaiseEvent SimulationIsDone()
            Case MSG_HID_SIM_PROGRESS
                RaiseEvent Progress(percent)
        End Select

        ' Every message, handled or not, is also passed to the base window procedure.
        MyBase.WndProc(m)
    End Sub


End Class
