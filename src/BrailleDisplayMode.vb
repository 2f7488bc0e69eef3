''' <summary>
''' The braille display mode, in which the device serves a host as its braille display. The driver
''' reports the mode's state and its channels through EVID_BRL_EMU events, raised here.
''' </summary>
Public Class BrailleDisplayMode

    ''' <summary>
    ''' Start passes a value of this type to the driver as setup.Channel, and each event's channel
    ''' is read back as this type.
    ''' </summary>
    <Flags()> Public Enum Channels As Integer
        None = 0
    End Enum

    Public Enum Protocol As Integer
        None = 0
    End Enum

    Public Enum DeviceEmulationMode As Integer
        None = 0
    End Enum

    ''' <summary>
    ''' Start sends these keys to the driver as the custom shortcut, and CustomShortcut reports them
    ''' back from the event's customShortcut.
    ''' </summary>
    <Flags()> Public Enum BrailleKeys As Integer
        None = 0
    End Enum

    Public Shared Event Started(ByVal channel As Channels, ByVal deviceName As String)
    Public Shared Event Stopped()
    Public Shared Event ConnectionChanged(ByVal channel As Channels, ByVal connected As Boolean, ByVal deviceName As String)
    Public Shared Event CurrentChannelChanged(ByVal channel As Channels, ByVal deviceName As String)
    Public Shared Event CustomShortcut(ByVal brlKeys As BrailleKeys)

    ''' <summary>
    ''' Follows the driver's STARTED and STOPPED events.
    ''' </summary>
    Private Shared isRunning As Boolean = False

    ''' <summary>
    ''' The handler is attached on the first use of the class, so isRunning and the events reflect
    ''' only driver events that arrive after that.
    ''' </summary>
    Shared Sub New()
        AddHandler VarioUltraInputEx.OnBrlDispModeEvent, AddressOf OnBrlDispModeEvent
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' This follows the driver's STARTED and STOPPED events, not the calls: it does not turn True
    ''' when Start returns, only when STARTED arrives.
    ''' </summary>
    Public Shared ReadOnly Property Running() As Boolean
        Get
            Return isRunning
        End Get
    End Property

    ''' <summary>
    ''' The five arguments go into one setup structure in a single driver call; whether the mode
    ''' started is known only when Started is raised.
    ''' </summary>
    Public Shared Sub Start(ByVal usbHidProtocol As Protocol, ByVal serialProtocol As Protocol, ByVal btHidProtocol As Protocol, ByVal channel As Channels, ByVal shortcutKeys As BrailleKeys)
        Dim setup As New NativeStructures.BRLDISP_MODE_SETUP
        setup.UsbHidProtocol = usbHidProtocol
        setup.SerialProtocol = serialProtocol
        setup.BtHidProtocol = btHidProtocol
        setup.Channel = channel
        setup.keys = shortcutKeys
        DriverAPI.BrailleDisplayModeLow.Start(setup)
    End Sub

    Public Shared Sub [Stop]()
        DriverAPI.BrailleDisplayModeLow.Stop()
    End Sub

    ''' <summary>
    ''' A channel that the driver maps to a Bluetooth address is named by that device; any other
    ''' has no name.
    ''' </summary>
    Private Shared Function DeviceName(ByVal channel As Channels) As String
        ' A map of 0 means no Bluetooth device serves the channel.
        Dim address As Long = DriverAPI.BrailleDisplayModeLow.GetDeviceMap(channel)
        If address = 0 Then
            Return String.Empty
        End If
        ' Building a BluetoothDevice queries the remote name at once, inside the event handler; if
        ' that query fails, Name stays String.Empty.
        Return New Bluetooth.BluetoothDevice(address).Name
    End Function

    Private Shared Sub OnBrlDispModeEvent(ByVal ev As NativeStructures.BRLDISP_MODE_EV_DATA)
        ' The channel is read for every event, though STOPPED and CUSTOM_SHORTCUT do not use it.
        Dim channel As Channels = ev.internalData.channelData.Channel
        ' An event ID not listed here is ignored and raises nothing.
        Select Case ev.eventID
            Case NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_STARTED
                isRunning = True
                RaiseEvent Started(channel, DeviceName(channel))
            Case NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_STOPPED
                isRunning = False
                RaiseEvent Stopped()
            Case NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_CH_CONNECTED
                RaiseEvent ConnectionChanged(channel, True, DeviceName(channel))
            Case NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_CH_DISCONNECTED
                RaiseEvent ConnectionChanged(channel, False, DeviceName(channel))
            Case NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_CH_CHANGED
                RaiseEvent CurrentChannelChanged(channel, DeviceName(channel))
            Case NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_CUSTOM_SHORTCUT
                RaiseEvent CustomShortcut(CType(ev.internalData.customShortcut, BrailleKeys))
        End Select
    End Sub

End Class
