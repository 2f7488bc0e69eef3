Imports System.Runtime.InteropServices

''' <summary>
''' The operating system's functions in coredll that the library calls, declared Unicode as on the
''' device.
''' </summary>
Friend Class NativeMethods

    ''' <summary>
    ''' Only shared declarations are here, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Driver and power"
    ''' <summary>
    ''' Win32 reports failure as INVALID_HANDLE_VALUE (-1), not IntPtr.Zero, so that is the value to
    ''' test for.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' The buffers and the byte count are raw pointers, so the caller allocates and frees them; a
    ''' False result means the control code failed.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function DeviceIoControl(ByVal hDevice As IntPtr, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer, ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByVal lpBytesReturned As IntPtr, ByVal lpOverlapped As IntPtr) As Boolean
    End Function
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function SetSystemPowerState(ByVal psState As IntPtr, ByVal StateFlags As Integer, ByVal Options As Integer) As Integer
    End Function
    ''' <summary>
    ''' Unlike the Boolean functions, this returns a Win32 error code, with ERROR_SUCCESS (0) on
    ''' success.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function GetDevicePower(ByVal pvDevice As String, ByVal dwDeviceFlags As Integer, ByRef pDeviceState As NativeConstants.CEDEVICE_POWER_STATE) As Integer
    End Function
    ''' <summary>
    ''' Like GetDevicePower, this returns ERROR_SUCCESS (0) on success, not a Boolean.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function SetDevicePower(ByVal pvDevice As String, ByVal dwDeviceFlags As Integer, ByVal DeviceState As NativeConstants.CEDEVICE_POWER_STATE) As Integer
    End Function
#End Region

#Region "Message queues and events"
    ''' <summary>
    ''' lpOptions is passed ByRef so the structure travels as a pointer; its dwSize must hold the
    ''' structure's size.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function CreateMsgQueue(ByVal lpszName As String, ByRef lpOptions As MSGQUEUEOPTIONS) As IntPtr
    End Function
    ''' <summary>
    ''' Blocks for dwTimeout ms (-1: until a message arrives or the queue is closed).
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function ReadMsgQueue(ByVal hMsgQ As IntPtr, ByVal lpBuffer As IntPtr, ByVal cbBufferSize As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal dwTimeout As Integer, ByRef pdwFlags As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Closes the handle that CreateMsgQueue returned.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function CloseMsgQueue(ByVal hMsgQ As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' For a name that already exists, Win32 returns the existing event instead of a new one.
    ''' Clock's alarm thread opens its event as auto-reset, so each signal releases exactly one
    ''' wait.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr
    End Function
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function OpenEvent(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal lpName As String) As IntPtr
    End Function
    ''' <summary>
    ''' Returns WAIT_OBJECT_0 when the handle is signalled; INFINITE blocks until then.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    End Function
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function
#End Region

#Region "Shell notifications"
    ''' <summary>
    ''' The entry is passed ByRef so it travels as a pointer; notifications then arrive as messages
    ''' to hwnd.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function SHChangeNotifyRegister(ByVal hwnd As IntPtr, ByRef pshcne As NativeStructures.SHCHANGENOTIFYENTRY) As Integer
    End Function
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function SHChangeNotifyDeregister(ByVal hwnd As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Frees the notification that a shell change message points to; each received notification is
    ''' freed once.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Sub SHChangeNotifyFree(ByVal pfcn As IntPtr)
    End Sub
#End Region

#Region "Time"
    ''' <summary>
    ''' Sets the named event that pwszAppName names ("\\.\Notifications\NamedEvents\NAME") at
    ''' lpTime, local time; a time that is not in the future cancels the registration.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function CeRunAppAtTime(ByVal pwszAppName As String, ByRef lpTime As NativeStructures.SYSTIME) As Boolean
    End Function
    ''' <summary>
    ''' Local time, the counterpart of GetSystemTime, which reads UTC.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Sub GetLocalTime(ByRef lpSystemTime As NativeStructures.SYSTIME)
    End Sub
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function SetLocalTime(ByRef lpSystemTime As NativeStructures.SYSTIME) As Boolean
    End Function
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Sub GetSystemTime(ByRef lpSystemTime As NativeStructures.SYSTIME)
    End Sub
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function SetSystemTime(ByRef lpSystemTime As NativeStructures.SYSTIME) As Boolean
    End Function
    ''' <summary>
    ''' Fills the 172-byte TIME_ZONE_INFORMATION block.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function GetTimeZoneInformation(ByVal lpTimeZoneInformation() As Byte) As Integer
    End Function
#End Region

End Class

''' <summary>
''' Options of CreateMsgQueue, as DeviceInput fills them.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Friend Structure MSGQUEUEOPTIONS
    ''' <summary>
    ''' This must equal the marshalled size of the structure, or CreateMsgQueue rejects the options.
    ''' </summary>
    Dim dwSize As Integer
    Dim dwFlags As Integer
    ''' <summary>
    ''' A value of 0 places no limit on the number of queued messages.
    ''' </summary>
    Dim dwMaxMessages As Integer
    ''' <summary>
    ''' The largest message in bytes; a buffer given to ReadMsgQueue needs room for a message of
    ''' this size.
    ''' </summary>
    Dim cbMaxMessage As Integer
    ''' <summary>
    ''' By default a Boolean in a structure marshals as a 4-byte Win32 BOOL; True opens the queue's
    ''' read end and False its write end.
    ''' </summary>
    Dim bReadAccess As Boolean
End Structure

''' <summary>
''' The base of the event classes in NativeStructures: the header and each payload that
''' DeviceEvent reads from the driver's message.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Friend MustInherit Class EventData
End Class
