Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports Xunit

Public Class PowerTests
    Inherits StandInTest

    ''' <summary>
    ''' Creates or opens a named event. OnGoingMtpTransfer reads true while an event named
    ''' OngoingTransfer exists.
    ''' </summary>
    <DllImport("coredll", CharSet:=CharSet.Unicode)>
    Private Shared Function CreateEvent(ByVal attributes As IntPtr, ByVal manualReset As Boolean, ByVal initialState As Boolean, ByVal name As String) As IntPtr
    End Function

    <DllImport("coredll")>
    Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    <Fact>
    Public Sub VibratePatternRunsItsOnPhasesBetweenTheVibrationEvents()
        Dim seen As New ConcurrentQueue(Of Boolean)
        Dim handler As Motor.VibrationChangedEventHandler = Sub(started) seen.Enqueue(started)
        AddHandler Motor.VibrationChanged, handler
        Try
            Dim mark As Long = TraceMark()
            ' Vibrate returns after the whole pattern of 50 ms on, 30 off and 50 on. The motor is
            ' switched twice, but VibrationChanged is raised only at the start and at the end.
            Motor.Vibrate(New Integer() {50, 30, 50}, False)
            Assert.Equal(New Boolean() {True, False}, seen.ToArray())
            Assert.Equal(New String() {"motor: on", "motor: off", "motor: on", "motor: off"}, TraceSince(mark))

            ' Switching the power directly raises the event as well, so two more entries follow.
            Motor.Power = True
            Assert.True(Motor.Power)
            Motor.Power = False
            Assert.Equal(New Boolean() {True, False, True, False}, seen.ToArray())
            ' An empty pattern is refused.
            Assert.Throws(Of ArgumentException)(Sub() Motor.Vibrate(New Integer() {}))
        Finally
            RemoveHandler Motor.VibrationChanged, handler
        End Try
    End Sub

    <Fact>
    Public Sub ShutDownAndRestartAnnounceTheirPowerAction()
        Dim seen As New ConcurrentQueue(Of Power.SystemAction)
        Dim handler As Power.OnPowerDownEventHandler = Sub(action, t) seen.Enqueue(action)
        AddHandler Power.OnPowerDown, handler
        Try
            Dim mark As Long = TraceMark()
            ' Each call traces its action and raises OnPowerDown with it, in call order. The
            ' events are waited for before the checks.
            Power.ShutDown()
            Power.Restart()
            Assert.True(WaitFor(Function() seen.Count = 2))
            Assert.Equal(New Power.SystemAction() {Power.SystemAction.Shutdown, Power.SystemAction.Restart}, seen.ToArray())
            Assert.Equal(New String() {"power: shutdown", "power: restart"}, TraceSince(mark))
        Finally
            RemoveHandler Power.OnPowerDown, handler
        End Try
    End Sub

    <Fact>
    Public Sub SuspendTakesBluetoothDownAndTheDeviceWakesUp()
        Bluetooth.State = Bluetooth.BT_STATE.STACK_UP
        ' Starts with the stack up, and the pause lets its state event pass before the handlers
        ' are added.
        Threading.Thread.Sleep(300)
        Dim seen As New ConcurrentQueue(Of String)
        Dim onWakeUp As Power.OnWakeUpEventHandler = Sub(source, t) seen.Enqueue("wake-up " & source.ToString())
        Dim onState As Bluetooth.OnStateChangedEventHandler = Sub() seen.Enqueue("bluetooth " & Bluetooth.State.ToString())
        Dim onPowerDown As Power.OnPowerDownEventHandler = Sub(action, t) seen.Enqueue("power-down " & action.ToString())
        AddHandler Power.OnWakeUp, onWakeUp
        AddHandler Bluetooth.OnStateChanged, onState
        AddHandler Power.OnPowerDown, onPowerDown
        Try
            ' Suspend raises three events: power-down Suspend, the stack going down, and wake-up
            ' PowerSwitch. Only the order of the power and wake events is checked, so the
            ' Bluetooth event may come anywhere among them.
            Power.Suspend()
            Assert.True(WaitFor(Function() seen.Count = 3))
            Assert.Contains("bluetooth STACK_DOWN", seen)
            Assert.Equal(New String() {"power-down Suspend", "wake-up PowerSwitch"}, seen.Where(Function(e) e.StartsWith("power") OrElse e.StartsWith("wake")).ToArray())
        Finally
            RemoveHandler Power.OnWakeUp, onWakeUp
            RemoveHandler Power.OnPowerDown, onPowerDown
            RemoveHandler Bluetooth.OnStateChanged, onState
            ' The stack is brought back up for the other tests.
            Bluetooth.State = Bluetooth.BT_STATE.STACK_UP
        End Try
    End Sub

    <Fact>
    Public Sub PowerSettingsAndTheMtpTransferAreReadBack()
        ' Each setting reads back as written.
        Power.DevicePowerState("BKL1:") = NativeConstants.CEDEVICE_POWER_STATE.OFF
        Assert.Equal(NativeConstants.CEDEVICE_POWER_STATE.OFF, Power.DevicePowerState("BKL1:"))
        Power.SystemPowerTimeout = 300
        Assert.Equal(300, Power.SystemPowerTimeout)
        Power.USBHostPower = True
        Assert.True(Power.USBHostPower)

        Assert.False(Power.OnGoingMtpTransfer)
        ' While this handle keeps the named event open, a transfer is reported; closing it ends
        ' the report.
        Dim transfer As IntPtr = CreateEvent(IntPtr.Zero, True, False, "OngoingTransfer")
        Assert.True(Power.OnGoingMtpTransfer)
        CloseHandle(transfer)
        Assert.False(Power.OnGoingMtpTransfer)
    End Sub

    <Fact>
    Public Sub BatteryStateGivesTheDevicesValues()
        ' VARIO_BATTERY of the test command (test.sh).
        Dim state As Battery.BatteryState = Battery.CurrentState
        ' The currents are negative in these settings while ACConnected and Charging are both
        ' true; each field is simply passed through.
        Assert.Equal(-310, state.Current)
        Assert.Equal(-300, state.AverageCurrent)
        Assert.Equal(2500, state.TotalCapacity)
        Assert.Equal(1800, state.EnergyAvailable)
        Assert.Equal(3850, state.Voltage)
        ' 72 matches 1800 of a total capacity of 2500.
        Assert.Equal(72, state.EnergyAvailablePercent)
        Assert.True(state.ACConnected)
        Assert.True(state.Charging)
        Assert.False(state.BatteryEmpty)
        Assert.True(state.CalibrationStatus)
        Assert.Equal(1790, state.ActualCharge)
        Assert.Equal(2480, state.ActualCapacity)
    End Sub

    <Fact>
    Public Sub PairingWithTheRightPinTrustsAndListsTheDevice()
        Dim seen As New ConcurrentQueue(Of String)
        Dim handler As Bluetooth.OnPairingCompleteEventHandler = Sub(device, result) seen.Enqueue(device.Name & " " & result)
        AddHandler Bluetooth.OnPairingComplete, handler
        Try
            Dim laptop As New Bluetooth.BluetoothDevice(&HA0B0C0D0E0F0L)
            ' The wrong PIN 1111 reports failure and leaves the device untrusted and unlisted.
            ' With 0000 pairing succeeds, and the device is then listed as trusted under its
            ' address.
            Bluetooth.PairDevice(laptop, "1111")
            Assert.False(laptop.Trusted)
            Assert.False(Bluetooth.Devices.ContainsKey(&HA0B0C0D0E0F0L))
            Bluetooth.PairDevice(laptop, "0000")

            Assert.Equal(New String() {"Laptop False", "Laptop True"}, seen.ToArray())
            Assert.True(Bluetooth.Devices(&HA0B0C0D0E0F0L).Trusted)
        Finally
            RemoveHandler Bluetooth.OnPairingComplete, handler
        End Try
    End Sub

    ''' <summary>
    ''' Two devices are in range and one is trusted, and both devices are in range. With the stack
    ''' down, none is in range or trusted, and pairing fails.
    ''' </summary>
    <Fact>
    Public Sub DiscoveryListsTheDevicesInRangeAndCountsTheTrustedOnes()
        ' A new program, whose list of devices starts empty and stays apart from the other tests'.
        Assert.Equal("2 1, Phone True, Laptop True; 0 0, Trusted False", InNewProgram(AddressOf DiscoverTwiceAndPair))
    End Sub

    ''' <summary>
    ''' Discovers with the Laptop paired, then with the stack down, where it pairs no more.
    ''' </summary>
    Private Shared Sub DiscoverTwiceAndPair()
        Dim seen As New ConcurrentQueue(Of String)
        AddHandler Bluetooth.OnDiscoverDevicesComplete, Sub(inRange, trusted) seen.Enqueue(inRange & " " & trusted)
        Try
            ' Pairing first makes this the one trusted device that discovery counts.
            Bluetooth.PairDevice(New Bluetooth.BluetoothDevice(&HA0B0C0D0E0F0L), "0000")
            Bluetooth.DiscoverDevices()
            WaitFor(Function() seen.Count = 1)
            ' Discovery has listed the second device under its address.
            Dim phone As Bluetooth.BluetoothDevice = Bluetooth.Devices(&H1122334455L)
            Dim laptop As Bluetooth.BluetoothDevice = Bluetooth.Devices(&HA0B0C0D0E0F0L)
            Dim result As String = String.Format("{0}, {1} {2}, {3} {4}; ", seen.Last(), phone.Name, phone.InRange, laptop.Name, laptop.InRange)

            Bluetooth.State = Bluetooth.BT_STATE.STACK_DOWN
            Bluetooth.DiscoverDevices()
            WaitFor(Function() seen.Count = 2)
            ' A fresh device object is used, so its Trusted value reflects only this pairing,
            ' which fails with the stack down.
            laptop = New Bluetooth.BluetoothDevice(&HA0B0C0D0E0F0L)
            Bluetooth.PairDevice(laptop, "0000")
            ' InNewProgram returns this string.
            AppDomain.CurrentDomain.SetData("result", result & seen.Last() & ", Trusted " & laptop.Trusted)
        Finally
            Bluetooth.State = Bluetooth.BT_STATE.STACK_UP
        End Try
    End Sub

    <Fact>
    Public Sub AuthenticationRequestListsTheDeviceAndAsksForPairing()
        Dim seen As New ConcurrentQueue(Of String)
        Dim onRequest As Bluetooth.OnPairingRequestEventHandler = Sub(device) seen.Enqueue("request " & device.Name & " " & device.InRange)
        Dim onList As Bluetooth.OnDeviceListChangedEventHandler = Sub() seen.Enqueue("list")
        AddHandler Bluetooth.OnPairingRequest, onRequest
        AddHandler Bluetooth.OnDeviceListChanged, onList
        Try
            ' BT_EV_DATA: BTE_AUTHENTICATION_REQUEST, padding, then the device's address.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BT, NativeConstants.BT_EVENT_ID.BTE_AUTHENTICATION_REQUEST, 0, &H22334455, &H11)
            Assert.True(WaitFor(Function() seen.Count = 2))
            ' The list change comes before the pairing request, and the requested device is in
            ' range.
            Assert.Equal(New String() {"list", "request Phone True"}, seen.ToArray())
            Assert.True(Bluetooth.Devices.ContainsKey(&H1122334455L))
        Finally
            RemoveHandler Bluetooth.OnPairingRequest, onRequest
            RemoveHandler Bluetooth.OnDeviceListChanged, onList
        End Try
    End Sub

End Class
