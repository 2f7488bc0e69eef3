' Creates a read-only message queue sized for driver event messages, registers it with the driver,
' and starts a high-priority background thread that blocks reading from it. Each message is read
' into one reusable unmanaged buffer, turned into a DeviceEvent and raised as OnDeviceEvent on
' that reader thread. Dispose unregisters from the driver, stops the loop, closes the queue, waits
' for the thread and then frees the buffer.
Imports System.Threading
Imports System.Runtime.InteropServices

Friend Class DeviceInput

#Region "declarations"
    Private thInput As Thread = Nothing
    Private hmsq_queue_read As IntPtr
    ''' <summary>
    ''' One unmanaged buffer reused for every read and owned by this object; it is freed only in
    ''' Dispose, after the reader thread has been joined or aborted.
    ''' </summary>
    Private pto_event_ptr As IntPtr
    Private inp_th_running As Boolean = True
    Private disposed As Boolean = False
#End Region

#Region "events"

    ''' <summary>
    ''' Raised on the reader thread, not on the thread that created the object, so handlers that
    ''' touch UI must marshal the call themselves.
    ''' </summary>
    Friend Event OnDeviceEvent(ByVal DevEvent As DeviceEvent)

#End Region


    Private Sub InputProc()
        Dim msg_flags As Integer
        While inp_th_running
            ' INFINITE waits until a message arrives; on a failed read it sleeps 10 ms so the loop
            ' does not spin.
            If NativeMethods.ReadMsgQueue(hmsq_queue_read, pto_event_ptr, NativeConstants.EVENT_MESSAGE_SIZE, msg_flags, NativeConstants.INFINITE, 0) Then
                Dim DevEvent As DeviceEvent = DeviceEvent.FromIntPtr(pto_event_ptr)
                ' Messages that FromIntPtr cannot turn into an event are dropped silently.
                If DevEvent IsNot Nothing Then
                    RaiseEvent OnDeviceEvent(DevEvent)
                End If
            Else
                Thread.Sleep(10)
            End If

        End While
    End Sub

    Public Sub New()
        ' EVENT_MESSAGE_SIZE is also cbMaxMessage and the read size, since each message is copied
        ' into this buffer.
        pto_event_ptr = Marshal.AllocHGlobal(NativeConstants.EVENT_MESSAGE_SIZE)
        Dim options As New MSGQUEUEOPTIONS()
        options.dwSize = Marshal.SizeOf(options)
        options.dwFlags = 0
        options.dwMaxMessages = 64
        options.cbMaxMessage = NativeConstants.EVENT_MESSAGE_SIZE
        options.bReadAccess = True
        hmsq_queue_read = NativeMethods.CreateMsgQueue(Nothing, options)
        If hmsq_queue_read = IntPtr.Zero Then Throw New Exception("Could not create message queue")
        DriverAPI.RegisterIO(hmsq_queue_read, 0)
        thInput = New Thread(AddressOf InputProc)
        thInput.IsBackground = True
        thInput.Priority = ThreadPriority.Highest
        thInput.Start()
    End Sub

    Public Sub Dispose()
        If Not disposed Then
            DriverAPI.UnregisterIO()
            ' The loop only sees this flag after its current read returns, so the Join below waits
            ' up to 1000 ms before aborting the thread.
            inp_th_running = False
            NativeMethods.CloseMsgQueue(hmsq_queue_read)
            If Not thInput.Join(1000) Then
                thInput.Abort()
            End If
            Marshal.FreeHGlobal(pto_event_ptr)
            hmsq_queue_read = Nothing
            disposed = True
        End If
    End Sub



End Class
