' Sends an array of key codes, one at a time on a worker thread, to a driver call that simulates
' braille key events, and reports start, progress and completion as shared events. The worker
' never raises the events itself. It posts private messages to this message window, and WndProc
' raises the events on the thread that handles the window's messages. A single instance, reached
' through Instance, holds the run state. For that reason SimulationBegin waits for any earlier run
' first, and SimulationStop only clears the flag that the worker checks between keys.
Imports System.Runtime.InteropServices

''' <summary> Vario Braille Display mod Screen lib</summary>
''' <remarks>MSG_BRAILLE_SIM_{START|PROGRESS|DONE} should be aligned with Vario_BRMOD_SCREEN.H</remarks>
Public Class KeySim
    Inherits Microsoft.WindowsCE.Forms.MessageWindow
    Const MSG_BRAILLE_SIM_START As Int32 = 32775
    Const MSG_BRAILLE_SIM_PROGRESS As Int32 = 32776
    Const MSG_BRAILLE_SIM_DONE As Int32 = 32777

    Dim isRunning As Boolean = False
    Dim thread As System.Threading.Thread
#Region "Singleton"
    Private Shared ReadOnly lock As New Object()
    Private Shared _instance As KeySim = Nothing
    Public Shared ReadOnly Property Instance() As KeySim
        Get
            If _instance Is Nothing Then
                SyncLock lock
                    _instance = New KeySim()
                End SyncLock
            End If
            Return _instance
        End Get
    End Property
#End Region
    ' beginning of the simulation
    Public Shared Event SimulationIsBegin()
    ' end of the simulation
    Public Shared Event SimulationIsDone()
    ' progress notify
    Public Shared Event Progress(ByVal percent As Int32)

    Private _simDelay As Integer = 10
    Private lastPercent As Integer = 0
    Private percent As Integer = 0
    Private buffDots As UInt32() = Nothing
    Dim data As NativeStructures.SIM_KEYS_DATA = Nothing
    ''' <summary>
    ''' One event record is built here and reused for every key. Its time stamp is taken once, at
    ''' construction, and SimulateKeys does not refresh it.
    ''' </summary>
    Sub New()
        data = New NativeStructures.SIM_KEYS_DATA()
        data.hdr.id = NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS
        data.hdr.time_stamp = Environment.TickCount
    End Sub
#Region "Public Methods"
    ''' <summary> is simulation running?</summary>
    Public ReadOnly Property IsSimulationRunning() As Boolean
        Get
            Return isRunning
        End Get
    End Property
    ''' <summary> start new async dots(UInt16[] or UInt8[]) simulation</summary>
    Public Sub SimulationBegin(ByVal dots As UInt32(), Optional ByVal simDelay As Integer = 10)
        ' Does nothing unless the display mode is running and dots is given. isRunning is set
        ' before the thread starts, so the worker's loop does not exit at once and
        ' IsSimulationRunning reads true immediately.
        If (BrailleDisplayMode.Running And (Not dots Is Nothing)) Then
            ' The runs share their state, so a previous run ends before this one starts.
            If thread IsNot Nothing Then thread.Join()
            isRunning = True
            _simDelay = simDelay
            percent = 0
            buffDots = dots
            thread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf SimulationThread))
            thread.Start()
        End If
    End Sub
    ''' <summary> start sync panning simulation</summary>
    Private Sub SimulationThread()

        ' START and DONE are posted, not sent, so the worker does not wait for handlers, and the
        ' window's queue delivers them in order with the progress messages. DONE is posted and
        ' isRunning is cleared even when the run was stopped early.
        Dim msg As Microsoft.WindowsCE.Forms.Message = _
        Microsoft.WindowsCE.Forms.Message.Create(Hwnd, MSG_BRAILLE_SIM_START, IntPtr.Zero, IntPtr.Zero)
        Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(msg)
        If (Not buffDots Is Nothing) Then
            SimulateKeys(buffDots)
            Me.buffDots = Nothing
        End If
        msg = Microsoft.WindowsCE.Forms.Message.Create(Hwnd, MSG_BRAILLE_SIM_DONE, IntPtr.Zero, IntPtr.Zero)
        Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(msg)
        isRunning = False

    End Sub
    ''' <param name="keys">key buff</param>
    ''' <remarks>add 0 between each key</remarks>

    Private Sub SimulateKeys(ByRef keys As UInt32())
        Dim j As Integer = 1
        For Each key As UInt32 In keys
            ' SimulationStop takes effect here, before the next key is sent.
            If Not isRunning Then
                Exit For
            End If
            data.keyData.keyBytes = key
            ' A failing driver call is ignored, so one bad key does not end the run.
            Try
                DriverAPI.SetStructVal(NativeConstants.IOCTL_BPD_SIMULATE_EVENT, data)
            Catch ex As Exception
            End Try
            ' j counts the keys sent, so the last key gives 100. With 200 keys, j = 1 gives 0.5,
            ' which Math.Round turns into 0, and j = 3 gives 1.5, which rounds to 2. A message is
            ' posted only when the rounded value changes.
            percent = Math.Round((j / keys.Length) * 100)
            If percent <> lastPercent Then
                Dim msg As Microsoft.WindowsCE.Forms.Message = _
                Microsoft.WindowsCE.Forms.Message.Create(Hwnd, MSG_BRAILLE_SIM_PROGRESS, IntPtr.Zero, IntPtr.Zero)
                Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(msg)
            End If
            lastPercent = percent
            j = j + 1
            ' The pause comes only after a zero key, that is, once per separator, with simDelay in
            ' milliseconds.
            If (key = 0) Then
                System.Threading.Thread.Sleep(_simDelay)
            End If
        Next
    End Sub
    ''' <summary> stop simulation</summary>
    Public Sub SimulationStop()
        isRunning = False
    End Sub
#End Region
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Select Case m.Msg
            Case MSG_BRAILLE_SIM_START
                RaiseEvent SimulationIsBegin()
            Case MSG_BRAILLE_SIM_DONE
                RaiseEvent SimulationIsDone()
            Case MSG_BRAILLE_SIM_PROGRESS
                ' Reports percent as it stands when this message is handled, which can be later
                ' than when the message was posted.
                RaiseEvent Progress(Me.percent)
        End Select
        MyBase.WndProc(m)
    End Sub
End Class
