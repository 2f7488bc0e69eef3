' Wraps device power control (per-device power state, suspend, restart, shutdown, system power
' timeout and USB host power) around VarioLib.DriverAPI and native calls. It also turns low-level
' power and system notifications from VarioUltraInputEx into two shared events. The shared
' constructor subscribes to those notifications before the class is first used, so OnPowerDown and
' OnWakeUp can only fire after Power has been touched. Power-down is raised on the notifying
' thread, while wake-up is handed to the thread pool and raised there. Suspend, and a timeout set
' to zero, both set the Bluetooth stack state to STACK_DOWN first.
Imports System.Threading

Public Class Power
    Public Enum WakeUpSource
        Unknown
        PowerSwitch
        Alarm
        USB
    End Enum

    Public Enum SystemAction
        None
        [Suspend]
        [Shutdown]
        [Restart]
    End Enum

    Public Enum RESUME_FLAGS As Integer
        RF_SYSTEM_KEYS = 0
        RF_BRAILLE_KEYS = 1
        RF_DISPALY_KEYS = 2
        RF_AUDIO_EVENT = 3
        RF_BATTERY_EVENT = 4
        RF_RTC_ALARM = 5
        RF_USB_DEVICE_EVENT = 6
    End Enum

    Public Delegate Sub OnPowerDownEventHandler(ByVal action As SystemAction, ByVal timeStamp As Long)
    Public Shared Event OnPowerDown As OnPowerDownEventHandler

    Public Delegate Sub OnWakeUpEventHandler(ByVal reason As WakeUpSource, ByVal timeStamp As Long)
    Public Shared Event OnWakeUp As OnWakeUpEventHandler

    Shared Sub New()
        AddHandler VarioUltraInputEx.OnPowerEvent, AddressOf OnPowerEvent
        AddHandler VarioUltraInputEx.OnSystemNotification, AddressOf OnSystemNotification
    End Sub

    Public Shared Property DevicePowerState(ByVal DeviceName As String) As NativeConstants.CEDEVICE_POWER_STATE
        Get
            ' d starts as UNSPECIFIED, and that is what is returned if the call does not set it;
            ' the call's result is not checked.
            Dim d As NativeConstants.CEDEVICE_POWER_STATE = NativeConstants.CEDEVICE_POWER_STATE.UNSPECIFIED
            NativeMethods.GetDevicePower(DeviceName, NativeConstants.POWER_NAME Or NativeConstants.POWER_FORCE, d)
            Return d
        End Get
        Set(ByVal value As NativeConstants.CEDEVICE_POWER_STATE)
            NativeMethods.SetDevicePower(DeviceName, NativeConstants.POWER_NAME Or NativeConstants.POWER_FORCE, value)
        End Set
    End Property

    Public Shared ReadOnly Property OnGoingMtpTransfer() As Boolean
        Get
            ' Only the existence of the named event matters, so the handle is closed at once; if
            ' no such event exists, OpenEvent gives IntPtr.Zero and the property reads False.
            Dim h As IntPtr = NativeMethods.OpenEvent(NativeConstants.EVENT_ALL_ACCESS, False, "OngoingTransfer")
            If h <> IntPtr.Zero Then
                NativeMethods.CloseHandle(h)
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Public Shared Sub Suspend(Optional ByVal ResumeMask As RESUME_FLAGS = RESUME_FLAGS.RF_SYSTEM_KEYS)
        VarioLib.Bluetooth.State = VarioLib.Bluetooth.BT_STATE.STACK_DOWN
        VarioLib.DriverAPI.Suspend()
    End Sub

    Public Shared Sub Restart()
        VarioLib.DriverAPI.Restart(5000, False)
    End Sub

    Public Shared Sub ShutDown()
        VarioLib.DriverAPI.ShutDown()
    End Sub

    Public Shared Property SystemPowerTimeout() As Integer
        Get
            Return VarioLib.DriverAPI.SystemPowerTimeout
        End Get
        Set(ByVal value As Integer)
            ' The Bluetooth stack is taken down before the new timeout reaches the driver, and
            ' only for zero; other values leave Bluetooth as it is.
            If value = 0 Then
                VarioLib.Bluetooth.State = VarioLib.Bluetooth.BT_STATE.STACK_DOWN
            End If
            VarioLib.DriverAPI.SystemPowerTimeout = value
        End Set
    End Property


    Public Shared Property USBHostPower() As Boolean
        Get
            Return VarioLib.DriverAPI.USBHostPower
        End Get
        Set(ByVal value As Boolean)
            VarioLib.DriverAPI.USBHostPower = value
        End Set
    End Property

    Friend Shared Sub OnPowerEvent(ByVal data As NativeStructures.POWER_EV_DATA, ByVal timeStamp As Long)
        ' Notifications carrying SystemAction.None are dropped, so subscribers see only suspend,
        ' shutdown or restart actions.
        If data.SystemAction <> SystemAction.None Then
            RaiseEvent OnPowerDown(data.SystemAction, timeStamp)
        End If
    End Sub

    Friend Shared Sub OnSystemNotification(ByVal data As NativeStructures.SYS_NOTIF_EV_DATA, ByVal timeStamp As Long)
        If data.Notification = NativeConstants.SYSTEM_NOTIFICATION.NOTIFICATION_EVENT_WAKEUP Then
            ' Queuing lets this handler return without waiting for wake-up subscribers; the pair
            ' packs source and time stamp into the single Object state that QueueUserWorkItem
            ' passes along.
            ThreadPool.QueueUserWorkItem(AddressOf FireWakeUp, New KeyValuePair(Of Power.WakeUpSource, Long)(data.ExtraData.WakeUpSource, timeStamp))
        End If
    End Sub

    Private Shared Sub FireWakeUp(ByVal state As Object)
        ' The state is always the pair built in OnSystemNotification, so both casts succeed.
        RaiseEvent OnWakeUp(CType(state, KeyValuePair(Of Power.WakeUpSource, Long)).Key, CType(state, KeyValuePair(Of Power.WakeUpSource, Long)).Value)
    End Sub
End Class
