Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

''' <summary>
''' Bridges the device libraries and one TCP peer: device events are turned into JSON messages and
''' written to the peer, and JSON commands read from the peer are matched to methods by name,
''' invoked through reflection, and answered. All state is shared and static. The static constructor
''' subscribes to the device events, Start connects on a background thread, and asynchronous reads
''' then keep the command loop going. Any read, connect or write failure ends the session through
''' SendExitCommand.
''' </summary>
Public Class Remoting

    'This is not officially supported on CE!
    Private Const DEBUG_ON As Boolean = False

    ''' <summary>
    ''' TCP port on the peer that ConnectClient connects to.
    ''' </summary>
    Private Const SRV_PORT As Integer = 45312
    ''' <summary>
    ''' Byte count asked for in the first asynchronous read; ConnectClient declares readBuff with
    ''' this as its upper bound, so the buffer holds one byte more.
    ''' </summary>
    Private Const BUFF_SIZE As Integer = 1024
    ''' <summary>
    ''' Plain-text command that ends the session; ParseCommand compares it ignoring case and before
    ''' any JSON decoding.
    ''' </summary>
    Private Const EXIT_CMD As String = "System Exit"
    ''' <summary>
    ''' Key under which SendResponse stores the command or event identifier in each outgoing JSON
    ''' object.
    ''' </summary>
    Private Const ID As String = "ID"
    ''' <summary>
    ''' Identifier that SendError puts on every error message, so the peer can tell errors from
    ''' normal replies.
    ''' </summary>
    Private Const ERROR_ID As String = "ERROR"
    'The name of the hashtable entry that contains the parameters list
    Private Const PARAM_LIST As String = "ParamList"

    ''' <summary>
    ''' Sent as the ERROR_TYPE value of an error message, with the failing command string beside it.
    ''' </summary>
    Public Enum ErrorType As Integer
        ERROR_UNKNOWN = 0
        ERROR_NOT_FOUND = 1
        ERROR_NO_VALUES = 2
    End Enum

    ''' <summary>
    ''' Raised at most once per session, by SendExitCommand, when the peer says System Exit, the
    ''' connection cannot be made, or a read or write fails.
    ''' </summary>
    Public Shared Event OnExit()
    Public Shared Event OnMessage(ByVal message As String)
    Public Shared Event OnError(ByVal errMsg As String)
    Public Shared Event OnUnknownCommand(ByVal command As String)

    ''' <summary>
    ''' Created once in the static constructor and used by ConnectClient, ReadData, IsConnected and
    ''' Stop.
    ''' </summary>
    Private Shared client As TcpClient
    Private Shared netStr As NetworkStream
    ''' <summary>
    ''' Command-name lookup built by Reflection.ReflectVarioLib; RetrieveMethodInfoFromHashtable
    ''' reads it using the hash code of the command string as the key.
    ''' </summary>
    Private Shared methodTable As Hashtable
    Private Shared connThread As Thread
    Private Shared errType As ErrorType
    ''' <summary>
    ''' Guards SendExitCommand so handlers are removed and OnExit is raised only once.
    ''' </summary>
    Private Shared exiting As Boolean
    Private Shared drvAPI As DriverAPI
    ''' <summary>
    ''' Overwritten with DriverAPI.Keys by each key handler before its first nine entries are read.
    ''' </summary>
    Private Shared key_list(9) As Byte
    'The text read from the peer that is not yet handled as a command
    Private Shared received As New StringBuilder()
    ''' <summary>
    ''' Kept across reads so that a UTF-16 character whose two bytes arrive in separate reads is
    ''' still decoded; the decoder holds the odd trailing byte until the next call.
    ''' </summary>
    Private Shared charDecoder As Decoder = Encoding.Unicode.GetDecoder()

    ''' <summary>
    ''' Runs once, before the first use of any member. Subscribing to device events here means
    ''' events can be raised before Start is called; SendData then drops them because no stream
    ''' exists yet.
    ''' </summary>
    Shared Sub New()
        methodTable = Reflection.ReflectVarioLib()
        AddHandlers()
        exiting = False
        client = New TcpClient(AddressFamily.InterNetwork)
    End Sub

    ''' <summary>
    ''' Returns False before the client exists. Socket.Connected shows the state as of the last
    ''' socket operation, so a peer that vanished silently can still read as connected until a read
    ''' or write fails.
    ''' </summary>
    Public Shared ReadOnly Property IsConnected() As Boolean
        Get
            If client Is Nothing Then
                Return False
            End If
            Return client.Client.Connected
        End Get
    End Property

#Region "ACTUAL TYPED HANDLER IMPLEMENTATION"

    ''' <summary>
    ''' Ignores the Keys argument and sends the nine entries b0 to b8 from DriverAPI.Keys, so that
    ''' array must hold at least nine items or Add throws inside the event. The result goes out
    ''' under the ID "Input_Keys".
    ''' </summary>
    Private Shared Sub OnInputChange(ByVal Keys As Int32, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        key_list = DriverAPI.Keys
        ht.Add("b0", key_list(0))
        ht.Add("b1", key_list(1))
        ht.Add("b2", key_list(2))
        ht.Add("b3", key_list(3))
        ht.Add("b4", key_list(4))
        ht.Add("b5", key_list(5))
        ht.Add("b6", key_list(6))
        ht.Add("b7", key_list(7))
        ht.Add("b8", key_list(8))

        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("Input_Keys", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Builds the same "Input_Keys" message as OnInputChange. A peer therefore cannot tell
    ''' braille-key events from input-change or display-key events by ID.
    ''' </summary>
    Private Shared Sub OnBrailleKeys(ByVal Keys As Int32, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        key_list = DriverAPI.Keys
        ht.Add("b0", key_list(0))
        ht.Add("b1", key_list(1))
        ht.Add("b2", key_list(2))
        ht.Add("b3", key_list(3))
        ht.Add("b4", key_list(4))
        ht.Add("b5", key_list(5))
        ht.Add("b6", key_list(6))
        ht.Add("b7", key_list(7))
        ht.Add("b8", key_list(8))

        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("Input_Keys", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Third handler producing the identical "Input_Keys" message from DriverAPI.Keys, with the
    ''' Keys argument unused.
    ''' </summary>
    Private Shared Sub OnDisplayKeys(ByVal Keys As Int32, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        key_list = DriverAPI.Keys
        ht.Add("b0", key_list(0))
        ht.Add("b1", key_list(1))
        ht.Add("b2", key_list(2))
        ht.Add("b3", key_list(3))
        ht.Add("b4", key_list(4))
        ht.Add("b5", key_list(5))
        ht.Add("b6", key_list(6))
        ht.Add("b7", key_list(7))
        ht.Add("b8", key_list(8))

        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("Input_Keys", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Forwards the joystick direction code unchanged, with the event timestamp, as "Joystick".
    ''' </summary>
    Private Shared Sub OnJoystick(ByVal Direction As Int32, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Direction", Direction)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("Joystick", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Sends the raw system-key bit value as "SystemKeys"; the peer has to decode the bits.
    ''' </summary>
    Private Shared Sub OnKey(ByVal Keys As Int32, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Keys", Keys)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("SystemKeys", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' The sensor value arrives as a Short and is stored in the table as a Short before JSON
    ''' encoding.
    ''' </summary>
    Private Shared Sub OnSensor(ByVal Keys As Short, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Keys", Keys)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("SensorKeys", ht)
        SendResponse(cmdResp)
    End Sub
    Private Shared Sub OnPowerKey(ByVal Key As Boolean, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Key", Key)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("PowerKey", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' The audio flags enum value goes into the table unchanged; how it appears in JSON depends on
    ''' JSON.JsonEncode.
    ''' </summary>
    Private Shared Sub OnAudio(ByVal AudioFlags As NativeConstants.AUDIO_DATA_FLAGS, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("AudioFlags", AudioFlags)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("OnAudio", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Port arrival or removal, forwarded with the port name as given by the event.
    ''' </summary>
    Private Shared Sub OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String)
        Dim ht As New Hashtable
        ht.Add("Arrival", Arrival)
        ht.Add("PortName", PortName)
        Dim cmdResp As New RemotingCommandResponse("OnPortChange", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Argument order here is path then flag, the reverse of most handlers in this region, which
    ''' put the flag first.
    ''' </summary>
    Private Shared Sub OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean)
        Dim ht As New Hashtable
        ht.Add("Path", Path)
        ht.Add("Inserted", Inserted)
        Dim cmdResp As New RemotingCommandResponse("OnMediaChanged", ht)
        SendResponse(cmdResp)
    End Sub
    Private Shared Sub OnLockSwitch(ByVal Key As Boolean, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Key", Key)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("OnLockSwitch", ht)
        SendResponse(cmdResp)
    End Sub
    Private Shared Sub OnModeSwitch(ByVal Key As Boolean, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Key", Key)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("OnModeSwitch", ht)
        SendResponse(cmdResp)
    End Sub

    ''' <summary>
    ''' Carries no parameters: the response's parameter table is Nothing, and SendResponse stores
    ''' that under ParamList.
    ''' </summary>
    Private Shared Sub OnDeviceListChanged()
        Dim cmdResp As New RemotingCommandResponse("OnDeviceListChanged", Nothing)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Reports only the two device counts. The peer has to ask for Bluetooth.get_Devices to get the
    ''' devices themselves.
    ''' </summary>
    Private Shared Sub OnDiscoverDevicesComplete(ByVal DevicesInRangeCnt As Int32, ByVal TrustedDevicesInRangeCnt As Int32)
        Dim ht As New Hashtable
        ht.Add("DevicesInRangeCnt", DevicesInRangeCnt)
        ht.Add("TrustedDevicesInRangeCnt", TrustedDevicesInRangeCnt)
        Dim cmdResp As New RemotingCommandResponse("Bluetooth.DiscoverDevices", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Copies the device fields into the table because the device object itself is not sent.
    ''' </summary>
    Private Shared Sub OnPairingComplete(ByVal device As Bluetooth.BluetoothDevice, ByVal Result As Boolean)
        Dim ht As New Hashtable
        ht.Add("Name", device.Name)
        ht.Add("Address", device.Address)
        ht.Add("InRange", device.InRange)
        ht.Add("Trusted", device.Trusted)
        ht.Add("Result", Result)
        Dim cmdResp As New RemotingCommandResponse("OnPairingComplete", ht)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Includes the device PIN in the outgoing message, so the peer can show or confirm it.
    ''' </summary>
    Private Shared Sub OnPairingRequest(ByVal Device As Bluetooth.BluetoothDevice)
        Dim ht As New Hashtable
        ht.Add("Name", Device.Name)
        ht.Add("Address", Device.Address)
        ht.Add("InRange", Device.InRange)
        ht.Add("Trusted", Device.Trusted)
        ht.Add("PIN", Device.PIN)
        Dim cmdResp As New RemotingCommandResponse("OnPairingRequest", ht)
        SendResponse(cmdResp)
    End Sub
    Private Shared Sub OnStateChanged()
        Dim cmdResp As New RemotingCommandResponse("OnStateChanged", Nothing)
        SendResponse(cmdResp)
    End Sub
    ''' <summary>
    ''' Splits the alarm time into six integer fields. Date kind and fractions of a second are not
    ''' sent.
    ''' </summary>
    Private Shared Sub OnAlarm(ByVal AlarmTime As System.DateTime)
        RaiseEvent OnMessage("OnAlarm")
        Dim ht As New Hashtable
        ht.Add("Year", AlarmTime.Year)
        ht.Add("Month", AlarmTime.Month)
        ht.Add("Day", AlarmTime.Day)
        ht.Add("Hour", AlarmTime.Hour)
        ht.Add("Minute", AlarmTime.Minute)
        ht.Add("Second", AlarmTime.Second)

        Dim cmdResp As New RemotingCommandResponse("Clock_OnAlarm", ht)
        SendResponse(cmdResp)
    End Sub

    ''' <summary>
    ''' The channel enum value and device name are forwarded with the BDM_ prefix used by all
    ''' braille display mode messages.
    ''' </summary>
    Private Shared Sub Started(ByVal channel As BrailleDisplayMode.Channels, ByVal deviceName As String)
        Dim ht As New Hashtable
        ht.Add("Channel", channel)
        ht.Add("Name", deviceName)
        Dim cmdResp As New RemotingCommandResponse("BDM_Started", ht)
        SendResponse(cmdResp)
    End Sub

    Private Shared Sub Stopped()
        Dim cmdResp As New RemotingCommandResponse("BDM_Stopped", Nothing)
        SendResponse(cmdResp)
    End Sub

    Private Shared Sub ConnectionChanged(ByVal channel As BrailleDisplayMode.Channels, ByVal connected As Boolean, ByVal deviceName As String)
        Dim ht As New Hashtable
        ht.Add("Channel", channel)
        ht.Add("Connected", connected)
        ht.Add("Name", deviceName)
        Dim cmdResp As New RemotingCommandResponse("BDM_ConnectionChanged", ht)
        SendResponse(cmdResp)
    End Sub

    Private Shared Sub CurrentChannelChanged(ByVal channel As BrailleDisplayMode.Channels, ByVal deviceName As String)
        Dim ht As New Hashtable
        ht.Add("Channel", channel)
        ht.Add("Name", deviceName)
        Dim cmdResp As New RemotingCommandResponse("BDM_CurrentChannelChanged", ht)
        SendResponse(cmdResp)
    End Sub

    ''' <summary>
    ''' The braille-key enum value is sent unchanged under BrailleKeys.
    ''' </summary>
    Private Shared Sub CustomShortcut(ByVal brlKeys As BrailleDisplayMode.BrailleKeys)
        Dim ht As New Hashtable
        ht.Add("BrailleKeys", brlKeys)
        Dim cmdResp As New RemotingCommandResponse("BDM_CustomShortcut", ht)
        SendResponse(cmdResp)
    End Sub

    ''' <summary>
    ''' Started is True when vibration begins and False when it ends.
    ''' </summary>
    Private Shared Sub VibrationChanged(ByVal started As Boolean)
        Dim ht As New Hashtable
        ht.Add("Started", started)
        Dim cmdResp As New RemotingCommandResponse("Motor_VibrationChanged", ht)
        SendResponse(cmdResp)
    End Sub

    ''' <summary>
    ''' Subscribed to Power.OnPowerDown in AddHandlers; the action enum and timestamp are sent under
    ''' the ID given below.
    ''' </summary>
    Private Shared Sub OnSystemAction(ByVal action As Power.SystemAction, ByVal TimeStamp As Long)
        Dim ht As New Hashtable
        ht.Add("Action", action)
        ht.Add("TimeStamp", TimeStamp)
        Dim cmdResp As New RemotingCommandResponse("Power_VibrationChanged", ht)
        SendResponse(cmdResp)
    End Sub



#End Region


    ''' <summary>
    ''' The connect runs on a background thread so Start returns at once and the thread does not
    ''' keep the process alive. The thread ends once the first read is queued; later reads run on
    ''' the stream's callback threads.
    ''' </summary>
    Public Shared Sub Start()
        connThread = New Thread(AddressOf ConnectClient)
        connThread.IsBackground = True
        connThread.Start()
        RaiseEvent OnMessage("HELLO!")
    End Sub

    ''' <summary>
    ''' Gives the connect thread up to one second to finish before aborting it, then closes the
    ''' socket if it still reports connected. Any exception, including one from calling Stop before
    ''' Start, is swallowed.
    ''' </summary>
    Public Shared Sub [Stop]()
        Try
            If Not connThread.Join(1000) Then
                connThread.Abort()
            End If
            If client IsNot Nothing Then
                If client.Client IsNot Nothing Then
                    If client.Client.Connected Then
                        client.Client.Close()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets other code send its own message through the same JSON path, with any ID and parameter
    ''' table.
    ''' </summary>
    Public Shared Sub DispatchData(ByVal ID As String, ByVal paramList As Hashtable)
        Dim cmdResp As New RemotingCommandResponse(ID, paramList)
        SendResponse(cmdResp)
    End Sub

#Region "HANDLER MANAGEMENT"

    ''' <summary>
    ''' Each device event is wired to the handler of the same shape in the typed handler region.
    ''' Every event here should also appear in RemoveHandlers, or it will keep firing after the
    ''' session ends.
    ''' </summary>
    Private Shared Sub AddHandlers()
        AddHandler VarioUltraInputEx.OnBrailleKeys, New VarioUltraInputEx.OnBrailleKeysEventHandler(AddressOf OnBrailleKeys)
        AddHandler VarioUltraInputEx.OnInputChanged, New VarioUltraInputEx.OnInputChangedEventHandler(AddressOf OnInputChange)
        AddHandler VarioUltraInputEx.OnDisplayKeys, New VarioUltraInputEx.OnDisplayKeysEventHandler(AddressOf OnDisplayKeys)
        AddHandler VarioUltraInputEx.OnJoystick, New VarioUltraInputEx.OnJoystickEventHandler(AddressOf OnJoystick)
        AddHandler VarioUltraInputEx.OnKey, New VarioUltraInputEx.OnKeyEventHandler(AddressOf OnKey)
        AddHandler VarioUltraInputEx.OnSensor, New VarioUltraInputEx.OnSensorEventHandler(AddressOf OnSensor)
        AddHandler VarioUltraInputEx.OnPowerKey, New VarioUltraInputEx.OnPowerKeyEventHandler(AddressOf OnPowerKey)
        AddHandler VarioUltraInputEx.OnAudio, New VarioUltraInputEx.OnAudioEventHandler(AddressOf OnAudio)
        AddHandler VarioUltraInputEx.OnPortChange, New VarioUltraInputEx.OnPortChangeEventHandler(AddressOf OnPortChange)
        AddHandler VarioUltraInputEx.OnMediaChanged, New VarioUltraInputEx.OnMediaChangedEventHandler(AddressOf OnMediaChanged)
        AddHandler VarioUltraInputEx.OnLockSwitch, New VarioUltraInputEx.OnLockSwitchEventHandler(AddressOf OnLockSwitch)
        AddHandler VarioUltraInputEx.OnModeSwitch, New VarioUltraInputEx.OnModeSwitchEventHandler(AddressOf OnModeSwitch)

        AddHandler Bluetooth.OnDeviceListChanged, New Bluetooth.OnDeviceListChangedEventHandler(AddressOf OnDeviceListChanged)
        AddHandler Bluetooth.OnDiscoverDevicesComplete, New Bluetooth.OnDiscoverDevicesCompleteEventHandler(AddressOf OnDiscoverDevicesComplete)
        AddHandler Bluetooth.OnPairingComplete, New Bluetooth.OnPairingCompleteEventHandler(AddressOf OnPairingComplete)
        AddHandler Bluetooth.OnPairingRequest, New Bluetooth.OnPairingRequestEventHandler(AddressOf OnPairingRequest)
        AddHandler Bluetooth.OnStateChanged, New Bluetooth.OnStateChangedEventHandler(AddressOf OnStateChanged)

        AddHandler BrailleDisplayMode.Started, New BrailleDisplayMode.StartedEventHandler(AddressOf Started)
        AddHandler BrailleDisplayMode.Stopped, New BrailleDisplayMode.StoppedEventHandler(AddressOf Stopped)
        AddHandler BrailleDisplayMode.ConnectionChanged, New BrailleDisplayMode.ConnectionChangedEventHandler(AddressOf ConnectionChanged)
        AddHandler BrailleDisplayMode.CurrentChannelChanged, New BrailleDisplayMode.CurrentChannelChangedEventHandler(AddressOf CurrentChannelChanged)
        AddHandler BrailleDisplayMode.CustomShortcut, New BrailleDisplayMode.CustomShortcutEventHandler(AddressOf CustomShortcut)

        AddHandler Motor.VibrationChanged, New Motor.VibrationChangedEventHandler(AddressOf VibrationChanged)
        AddHandler Clock.OnAlarm, New Clock.OnAlarmEventHandler(AddressOf OnAlarm)
        AddHandler Power.OnPowerDown, New Power.OnPowerDownEventHandler(AddressOf OnSystemAction)

    End Sub

    ''' <summary>
    ''' The delegates are new objects, but delegates to the same static method compare equal, so
    ''' each RemoveHandler detaches the one that AddHandlers attached. Called only from
    ''' SendExitCommand.
    ''' </summary>
    Private Shared Sub RemoveHandlers()
        RemoveHandler VarioUltraInputEx.OnBrailleKeys, New VarioUltraInputEx.OnBrailleKeysEventHandler(AddressOf OnBrailleKeys)
        RemoveHandler VarioUltraInputEx.OnInputChanged, New VarioUltraInputEx.OnInputChangedEventHandler(AddressOf OnInputChange)
        RemoveHandler VarioUltraInputEx.OnDisplayKeys, New VarioUltraInputEx.OnDisplayKeysEventHandler(AddressOf OnDisplayKeys)
        RemoveHandler VarioUltraInputEx.OnJoystick, New VarioUltraInputEx.OnJoystickEventHandler(AddressOf OnJoystick)
        RemoveHandler VarioUltraInputEx.OnKey, New VarioUltraInputEx.OnKeyEventHandler(AddressOf OnKey)
        RemoveHandler VarioUltraInputEx.OnSensor, New VarioUltraInputEx.OnSensorEventHandler(AddressOf OnSensor)
        RemoveHandler VarioUltraInputEx.OnPowerKey, New VarioUltraInputEx.OnPowerKeyEventHandler(AddressOf OnPowerKey)
        RemoveHandler VarioUltraInputEx.OnAudio, New VarioUltraInputEx.OnAudioEventHandler(AddressOf OnAudio)
        RemoveHandler VarioUltraInputEx.OnPortChange, New VarioUltraInputEx.OnPortChangeEventHandler(AddressOf OnPortChange)
        RemoveHandler VarioUltraInputEx.OnMediaChanged, New VarioUltraInputEx.OnMediaChangedEventHandler(AddressOf OnMediaChanged)
        RemoveHandler VarioUltraInputEx.OnLockSwitch, New VarioUltraInputEx.OnLockSwitchEventHandler(AddressOf OnLockSwitch)
        RemoveHandler VarioUltraInputEx.OnModeSwitch, New VarioUltraInputEx.OnModeSwitchEventHandler(AddressOf OnModeSwitch)

        RemoveHandler Bluetooth.OnDeviceListChanged, New Bluetooth.OnDeviceListChangedEventHandler(AddressOf OnDeviceListChanged)
        RemoveHandler Bluetooth.OnDiscoverDevicesComplete, New Bluetooth.OnDiscoverDevicesCompleteEventHandler(AddressOf OnDiscoverDevicesComplete)
        RemoveHandler Bluetooth.OnPairingComplete, New Bluetooth.OnPairingCompleteEventHandler(AddressOf OnPairingComplete)
        RemoveHandler Bluetooth.OnPairingRequest, New Bluetooth.OnPairingRequestEventHandler(AddressOf OnPairingRequest)
        RemoveHandler Bluetooth.OnStateChanged, New Bluetooth.OnStateChangedEventHandler(AddressOf OnStateChanged)

        RemoveHandler BrailleDisplayMode.Started, New BrailleDisplayMode.StartedEventHandler(AddressOf Started)
        RemoveHandler BrailleDisplayMode.Stopped, New BrailleDisplayMode.StoppedEventHandler(AddressOf Stopped)
        RemoveHandler BrailleDisplayMode.ConnectionChanged, New BrailleDisplayMode.ConnectionChangedEventHandler(AddressOf ConnectionChanged)
        RemoveHandler BrailleDisplayMode.CurrentChannelChanged, New BrailleDisplayMode.CurrentChannelChangedEventHandler(AddressOf CurrentChannelChanged)
        RemoveHandler BrailleDisplayMode.CustomShortcut, New BrailleDisplayMode.CustomShortcutEventHandler(AddressOf CustomShortcut)

        RemoveHandler Motor.VibrationChanged, New Motor.VibrationChangedEventHandler(AddressOf VibrationChanged)
        RemoveHandler Clock.OnAlarm, New Clock.OnAlarmEventHandler(AddressOf OnAlarm)
        RemoveHandler Power.OnPowerDown, New Power.OnPowerDownEventHandler(AddressOf OnSystemAction)

    End Sub

#End Region

#Region "CONNECTION, DATA COMMUNICATION, COMMAND PARSING"

    ''' <summary>
    ''' Resolves the fixed host name, connects to the first non-IPv6 address, and queues the first
    ''' asynchronous read. readBuff is passed as the async state so ReadData can reuse the same
    ''' buffer.
    ''' </summary>
    Private Shared Sub ConnectClient()

        Dim readBuff(BUFF_SIZE) As Byte
        Dim hostEntry As IPHostEntry
        Dim ipV4Addr As IPAddress
        Try
            ' A failed lookup throws and is handled like a failed connect.
            hostEntry = Dns.GetHostEntry("PPP_PEER")

            ' Returns Nothing when every address is IPv6; Connect then throws
            ' ArgumentNullException, which the catch below turns into an exit.
            ipV4Addr = GetFirstIpv4Address(hostEntry.AddressList)

            'Fix for servers having multiple addresses
            RaiseEvent OnMessage("Trying To Connect")
            client.Connect(ipV4Addr, SRV_PORT)
        Catch e As Exception
            ' No peer to reach ends the link as a lost connection does.
            SendExitCommand()
            Return
        End Try

        RaiseEvent OnMessage("Connected")

        ' Connect either succeeds or throws into the catch above, so this is expected to be true
        ' here.
        If client.Client.Connected() Then
            ' If the connection has been established get the NetworkStream

            netStr = client.GetStream()
            ' BUFF_SIZE bytes are asked for here, while later reads in ReadData ask for the whole
            ' buffer length.
            netStr.BeginRead(readBuff, 0, BUFF_SIZE, New AsyncCallback(AddressOf ReadData), readBuff)
        End If

    End Sub

    ''' <summary>
    ''' Completes one read, adds the decoded text to received, handles every whole command now
    ''' present, then queues the next read on the same buffer. A failed EndRead or a zero-byte read
    ''' ends the session and queues no further read.
    ''' </summary>
    Private Shared Sub ReadData(ByVal res As IAsyncResult)
        Dim buff As Byte() = TryCast(res.AsyncState, Byte())
        Dim bytesReceived As Int32 = 0
        Dim serCmd As String
        Dim strm As NetworkStream = Nothing
        Try
            ' Taking the stream from the client again gives ReadData the stream to call EndRead
            ' on, since only the buffer is passed in the async state.
            strm = client.GetStream()
            bytesReceived = strm.EndRead(res)
        Catch e As Exception
            SendExitCommand()
            Return
        End Try
        ' Zero bytes: the peer has closed the connection.
        If bytesReceived = 0 Then
            SendExitCommand()
            Return
        End If

        Try
            ' A read may end inside a character or a command, or hold several commands.
            Dim chars(bytesReceived) As Char
            ' GetChars returns the number of characters actually decoded, so only those are
            ' appended; an odd trailing byte stays in charDecoder. Example: 7 bytes give 3
            ' characters, and the seventh byte is decoded with the next read.
            received.Append(chars, 0, charDecoder.GetChars(buff, 0, bytesReceived, chars, 0))
            ' One read can hold several commands, so NextCommand is called until it returns
            ' Nothing; a partial command stays in received for the next read.
            serCmd = NextCommand()
            While serCmd IsNot Nothing
                ParseCommand(serCmd)
                serCmd = NextCommand()
            End While

        Catch e As Exception

        Finally
            ' Runs even when handling a command threw, so one bad command does not stop the read
            ' loop. It also runs after a System Exit command, so reading goes on after OnExit.
            strm.BeginRead(buff, 0, buff.Length, New AsyncCallback(AddressOf ReadData), buff)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the first whole command out of the text received so far: a JSON object, or all of the
    ''' text where it starts with no object, as "System Exit" does. Nothing while an object is still
    ''' incomplete; an object cut off by the start of the next is dropped.
    ''' </summary>
    Private Shared Function NextCommand() As String
        ' Tracks brace depth outside string literals, and skips the character after a backslash
        ' inside a string. Example: with received holding {"a":"}"}{"b" the brace inside quotes is
        ' ignored, the first object is returned and removed, and the next call returns Nothing
        ' while {"b" waits for more data.
        Dim text As String = received.ToString()
        Dim depth As Integer = 0
        Dim inString As Boolean = False
        Dim escaped As Boolean = False
        ' Text that does not start with an object is taken whole and received is cleared. Only
        ' whitespace counts as non-empty text here, so a lone space is returned as a command.
        If Not text.TrimStart().StartsWith("{") Then
            received.Length = 0
            Return If(text.Length = 0, Nothing, text)
        End If
        For i As Integer = 0 To text.Length - 1
            If escaped Then
                escaped = False
            ElseIf inString Then
                ' While inside a string, a backslash sets escaped so the next character, such as
                ' an escaped quote, cannot end the string.
                escaped = (text(i) = "\"c)
                inString = (text(i) <> """"c)
            ElseIf text(i) = """"c Then
                inString = True
            ElseIf text(i) = "{"c Then
                ' Example: with {"a":1{"b":2} the second brace at index 6 is met at depth 1, the
                ' first six characters are dropped, and the recursive call returns {"b":2}.
                If depth > 0 Then
                    ' Commands hold no objects: this one was cut off, and the next starts here.
                    received.Remove(0, i)
                    Return NextCommand()
                End If
                depth += 1
            ElseIf text(i) = "}"c Then
                depth -= 1
                If depth = 0 Then
                    ' Removes the command and everything before it from received, leaving any
                    ' following text for the next call.
                    received.Remove(0, i + 1)
                    Return text.Substring(0, i + 1)
                End If
            End If
        Next
        ' Reached when the object is still open at the end of the text; received is left as it is.
        Return Nothing
    End Function

    'This will be the parser for the incoming commands

    Private Shared Sub ParseCommand(ByVal cmdString As String)
        ' Checked before JSON decoding because the exit command is plain text rather than an
        ' object.
        If String.Compare(cmdString, EXIT_CMD, True) = 0 Then
            SendExitCommand()
            Return
        End If
        Dim mi As System.Reflection.MethodInfo
        ' Text that cannot be decoded, or that lacks the fields DecodeJSON needs, gives Nothing
        ' and is dropped with no reply.
        Dim recCmd As RemotingCommand = DecodeJSON(cmdString)
        If recCmd Is Nothing Then
            Return
        End If
        ' Nothing here means the command name is not in the table; the exception path inside the
        ' lookup has already sent an error, and OnUnknownCommand is raised as well.
        mi = RetrieveMethodInfoFromHashtable(recCmd)
        If mi IsNot Nothing Then
            Dim retObj As Object = Nothing
            Try
                ' The target is invoked with Nothing as instance, so every method in the table is
                ' expected to be Shared. A command with parameters goes through the per-command
                ' conversions in InvokeWithParameters.
                If recCmd.paramList IsNot Nothing Then
                    'Dispatch call with parameters to object
                    retObj = InvokeWithParameters(recCmd, mi)
                Else
                    'Call function with no parameters
                    retObj = mi.Invoke(Nothing, Nothing)
                End If
            Catch ex As Exception
                ' Any exception from the call, including a wrong argument count, becomes an
                ' ERROR_UNKNOWN message for that command.
                SendError(ErrorType.ERROR_UNKNOWN, recCmd)
                Return
            End Try

            Try
                If retObj IsNot Nothing Then
                    ' The ID is built as type name, dot, method name. A property getter therefore
                    ' shows up as, for example, Bluetooth.get_State. Methods that return Nothing,
                    ' including Subs, send no reply.
                    IdentifyCommandAndSendResponse(mi.DeclaringType.Name & "." & mi.Name, retObj)
                End If
            Catch ex As Exception
                'exception - physically or logically don't exist, I just send a descriptor command that this failed
                SendError(ErrorType.ERROR_UNKNOWN, recCmd)
            End Try
        Else
            RaiseEvent OnUnknownCommand(recCmd.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Converts the loose JSON parameters to the argument types that each known command needs. Any
    ''' other command that arrives with parameters matches no Case, so the method is not invoked and
    ''' Nothing is returned.
    ''' </summary>
    Private Shared Function InvokeWithParameters(ByVal recCmd As RemotingCommand, ByVal mi As System.Reflection.MethodInfo) As Object
        Dim m As Object = Nothing
        Dim tmpAddress As Long = 0
        Select Case recCmd.commandString
            Case "Bluetooth.PairDevice" 'long value and string
                Dim tmpPin As String = String.Empty
                Dim objs() As Object
                Try
                    ' The first parameter is the device address and the second the PIN; a missing
                    ' or unconvertible value sends ERROR_NO_VALUES and stops here.
                    tmpAddress = CType(recCmd.paramList(0), Long)
                    tmpPin = CType(recCmd.paramList(1), String)
                    Dim dev As New Bluetooth.BluetoothDevice(tmpAddress)
                    objs = New Object() {dev, tmpPin}
                Catch ex As Exception
                    SendError(ErrorType.ERROR_NO_VALUES, recCmd)
                    Return Nothing
                End Try
                m = mi.Invoke(Nothing, objs)

            Case "Motor.set_Power"
                ' A conversion failure here is not caught in this method; it reaches ParseCommand,
                ' which sends ERROR_UNKNOWN.
                Dim val As Boolean = Convert.ToBoolean(recCmd.paramList(0))
                Dim objs As Object() = {val}
                Return mi.Invoke(Nothing, objs)

            Case "Motor.Vibrate"
                If recCmd.paramList Is Nothing Then
                    Return Nothing
                End If
                ' The first parameter is the repeat flag and the rest are the pattern values. A
                ' list with only the flag invokes nothing.
                If recCmd.paramList.Length > 1 Then
                    Dim tmpLen As Integer = recCmd.paramList.Length
                    Dim repeat As Boolean = True
                    Try
                        repeat = CType(recCmd.paramList(0), Boolean)
                    Catch e As Exception
                        SendError(ErrorType.ERROR_NO_VALUES, recCmd)
                        Return Nothing
                    End Try

                    ' Example: parameters [true, 100, 50, 200] give tmpLen 4, so vals has three
                    ' slots holding 100, 50 and 200. A value that cannot be converted becomes 0
                    ' and does not fail the command.
                    Dim vals(tmpLen - 2) As Int32

                    For i As Integer = 1 To tmpLen - 1
                        Try
                            vals(i - 1) = Convert.ToInt32(recCmd.paramList(i))
                        Catch exc As Exception
                            vals(i - 1) = 0
                        End Try
                    Next

                    ' Arguments go in as the pattern array and then the flag, the reverse of their
                    ' order in the parameter list.
                    m = mi.Invoke(Nothing, New Object() {vals, repeat})

                End If
            Case "Audio.set_MasterVolume" 'integral values here
                If recCmd.paramList Is Nothing Then
                    Return Nothing
                End If

                Dim tmpInt As Integer = 0

                Try
                    ' The volume is parsed from the first parameter as text. A parse or call
                    ' failure sends ERROR_NO_VALUES and leaves m as Nothing, so no reply follows.
                    tmpInt = Int32.Parse(recCmd.paramList(0))
                    m = mi.Invoke(Nothing, New Object() {tmpInt})
                    Return m
                Catch ex As Exception
                    SendError(ErrorType.ERROR_NO_VALUES, recCmd)
                End Try

            Case "SoundChip.set_HeadphonesMute"
                If recCmd.paramList Is Nothing Then
                    Return Nothing
                End If
                Dim tmpBool As Boolean = False
                Try
                    ' Boolean.Parse accepts only True or False text, in any letter case; any other
                    ' value sends ERROR_NO_VALUES.
                    tmpBool = Boolean.Parse(recCmd.paramList(0))
                    m = mi.Invoke(Nothing, New Object() {tmpBool})
                    Return m
                Catch ex As Exception
                    SendError(ErrorType.ERROR_NO_VALUES, recCmd)
                End Try

                Return m

            Case "DeviceInfo.get_PCBSerialNumber"
                If recCmd.paramList Is Nothing Then
                    Return Nothing
                End If

                Try
                    ' The parameters are only checked for presence; the getter is called with no
                    ' arguments, the same as in the no-parameter path of ParseCommand.
                    m = mi.Invoke(Nothing, Nothing)
                    Return m
                Catch ex As Exception
                    SendError(ErrorType.ERROR_UNKNOWN, recCmd)
                End Try

            Case "DeviceInfo.get_DeviceSerialNumber"
                If recCmd.paramList Is Nothing Then
                    Return Nothing
                End If

                Try
                    m = mi.Invoke(Nothing, Nothing)
                    Return m
                Catch ex As Exception
                    SendError(ErrorType.ERROR_UNKNOWN, recCmd)
                End Try

        End Select
        Return m
    End Function

    ''' <summary>
    ''' Turns a method's return value into a parameter table under the same ID and sends it. An ID
    ''' not listed here sends nothing, even when the call returned a value.
    ''' </summary>
    Private Shared Sub IdentifyCommandAndSendResponse(ByVal id As String, ByVal retObj As Object)
        'returns array of bytes for PCB SN (c1000 for instance) - NOT A SERIAL ABBREVIATION
        Select Case id
            Case "Bluetooth.get_State"
                Dim paramList As New Hashtable()
                Dim state As Bluetooth.BT_STATE
                Try
                    ' A value that cannot be cast to the state enum is reported as UNKNOWN rather
                    ' than failing the reply.
                    state = CType(retObj, Bluetooth.BT_STATE)
                Catch ex As Exception
                    state = Bluetooth.BT_STATE.UNKNOWN
                End Try

                paramList.Add("State", state)
                Dim cmdResp As New RemotingCommandResponse(id, paramList)
                SendResponse(cmdResp)
            Case "Bluetooth.get_Devices"
                Dim ht As New Hashtable
                ' Anything that is not a dictionary keyed by address gives Nothing and the NONE
                ' marker. Otherwise the entries are sent as ITEM1, ITEM2 and so on, numbered from
                ' 1 in enumeration order.
                Dim devices = TryCast(retObj, IDictionary(Of Long, Bluetooth.BluetoothDevice))
                If devices IsNot Nothing Then
                    Dim i As Integer = 0
                    For Each item As Object In devices
                        i += 1
                        ht.Add("ITEM" & i, item.ToString())
                    Next
                Else
                    'item.ToString() returns string of hex address
                    ht.Add("NONE", "NONE")
                End If

                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)

            Case "Battery.get_CurrentState"
                Dim ht As New Hashtable
                ' A value that is not a BatteryState returns without sending any reply.
                Dim obj = TryCast(retObj, Battery.BatteryState)
                If obj Is Nothing Then
                    Return
                End If

                If obj IsNot Nothing Then
                    ht.Add("ACConnected", obj.ACConnected)
                    ht.Add("AverageCurrent", obj.AverageCurrent)
                    ht.Add("BatteryEmpty", obj.BatteryEmpty)
                    ht.Add("CalibrationStatus", obj.CalibrationStatus)
                    ht.Add("Charging", obj.Charging)
                    ht.Add("Current", obj.Current)
                    ht.Add("EnergyAvailable", obj.EnergyAvailable)
                    ht.Add("EnergyAvailablePercent", obj.EnergyAvailablePercent)
                    ht.Add("TotalCapacity", obj.TotalCapacity)
                    ht.Add("Voltage", obj.Voltage)
                    ' The values read from ActualCharge and ActualCapacity go out under the
                    ' Reading names, so peer-side keys and property names differ here.
                    ht.Add("ReadingCharge", obj.ActualCharge)
                    ht.Add("ReadingCapacity", obj.ActualCapacity)


                Else
                    ht.Add("NONE", "NONE")
                End If

                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_DeviceType"
                Dim ht As New Hashtable
                ht.Add("DeviceType", retObj)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_BTMac"
                Dim ht As New Hashtable
                Dim cnt As Int32 = 0
                ' Each byte becomes its own entry, MAC1 first. A return value that is not an array
                ' throws here, and ParseCommand turns that into ERROR_UNKNOWN.
                For Each item As Byte In CType(retObj, Array)
                    cnt += 1
                    ht.Add("MAC" + cnt.ToString(), item)
                Next
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_FirmwareVersion"
                Dim ht As New Hashtable
                ht.Add("FWVersion", retObj)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_HardwareRevisionModule"
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        tmpStr = retObj.ToString()
                    Catch ex As Exception
                        tmpStr = String.Empty
                    End Try
                End If
                Dim ht As New Hashtable
                ht.Add("HwRevisionModule", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_HardwareRevisionMainboard"
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        tmpStr = retObj.ToString()
                    Catch ex As Exception
                        tmpStr = String.Empty
                    End Try
                End If
                Dim ht As New Hashtable
                ht.Add("HwRevisionMainboard", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_BootloaderVersion"
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        tmpStr = retObj.ToString()
                    Catch ex As Exception
                        tmpStr = String.Empty
                    End Try
                End If
                Dim ht As New Hashtable
                ht.Add("BootloaderVersion", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "Audio.get_MasterVolume"
                Dim ht As New Hashtable
                ht.Add("Volume", retObj)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)

            Case "DeviceInfo.get_PCBSerialNumber"
                Dim sb As New StringBuilder
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        Dim arr() As Byte = TryCast(retObj, Byte())
                        ' Bytes are decoded as ASCII. If the value is not a byte array, arr is
                        ' Nothing, arr.Length throws, and the catch sends an empty SN.
                        sb.Append(System.Text.Encoding.ASCII.GetString(arr, 0, arr.Length))
                        tmpStr = sb.ToString()
                    Catch ex As Exception
                        sb.Capacity = 0
                        tmpStr = String.Empty
                    End Try
                End If

                Dim ht As New Hashtable
                ht.Add("SN", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_DeviceSerialNumber"
                'returns only ASCII part of serial number
                Dim sb As New StringBuilder()
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        Dim arr() As Byte = TryCast(retObj, Byte())
                        ' Same ASCII decoding as the PCB serial number, sent under the same SN
                        ' key, so the peer tells them apart only by ID.
                        sb.Append(System.Text.Encoding.ASCII.GetString(arr, 0, arr.Length))
                        tmpStr = sb.ToString()
                    Catch ex As Exception
                        sb.Capacity = 0
                        tmpStr = String.Empty
                    End Try
                End If

                Dim ht As New Hashtable
                ht.Add("SN", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_OSVersion"
                Dim ht As New Hashtable
                ht.Add("OSVersion", retObj)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_CpuId"
                Dim sb As New StringBuilder()
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        Dim arr() As Byte = TryCast(retObj, Byte())
                        ' Hex gives uppercase digits without a leading zero. Example: bytes 0A and
                        ' FF become "A FF " with a trailing space, so byte boundaries depend on
                        ' the spaces.
                        For Each b As Byte In arr
                            sb.Append(Hex(b) & " ")
                        Next
                        tmpStr = sb.ToString()
                    Catch ex As Exception
                        sb.Capacity = 0
                        tmpStr = String.Empty
                    End Try
                End If

                Dim ht As New Hashtable
                ht.Add("CPUID", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
            Case "DeviceInfo.get_BootSDCId"
                Dim sb As New StringBuilder()
                Dim tmpStr As String = String.Empty
                If retObj IsNot Nothing Then
                    Try
                        Dim arr() As Byte = TryCast(retObj, Byte())
                        ' Same hex formatting as the CPU ID, sent under the SDCard key.
                        For Each b As Byte In arr
                            sb.Append((Hex(b) & " "))
                        Next
                        tmpStr = sb.ToString()
                    Catch ex As Exception
                        sb.Capacity = 0
                        tmpStr = String.Empty
                    End Try
                End If

                Dim ht As New Hashtable
                ht.Add("SDCard", tmpStr)
                Dim cmdResp As New RemotingCommandResponse(id, ht)
                SendResponse(cmdResp)
        End Select
    End Sub

    'I will be using a hashtable to keep all this stuff in order, else the O(n) lookups will cost a bit
    'and this could brick some slower devices in sync (VarioMini f.e)
    Private Shared Function RetrieveMethodInfoFromHashtable(ByVal cmd As RemotingCommand) As System.Reflection.MethodInfo
        'Save some checks further down the line
        If cmd Is Nothing Then
            Return Nothing
        End If
        Dim retMI As System.Reflection.MethodInfo = Nothing
        Try
            ' Hashtable returns Nothing for a missing key rather than throwing. The catch fires
            ' only when commandString is Nothing, and then sends ERROR_NOT_FOUND. The lookup
            ' relies on methodTable being keyed by the same GetHashCode value of the command
            ' string.
            retMI = TryCast(methodTable(cmd.commandString.GetHashCode()), System.Reflection.MethodInfo)
        Catch e As Exception
            'This means the method info was not found
            SendError(ErrorType.ERROR_NOT_FOUND, cmd)
            Return Nothing
        End Try
        Return retMI
    End Function

    ''' <summary>
    ''' Expects a top-level object with IsPersistent, CommandString and ParamList. Any decoding or
    ''' conversion failure is swallowed and Nothing is returned.
    ''' </summary>
    Private Shared Function DecodeJSON(ByVal jsonSer As String) As RemotingCommand
        'Be quick, this is critical
        If jsonSer Is Nothing Then
            Return Nothing
        End If
        Dim cmd As RemotingCommand = Nothing
        Try
            Dim hash As Hashtable = CType(JSON.JsonDecode(jsonSer), Hashtable)
            If hash Is Nothing Then
                Return Nothing
            End If

            ' IsPersistent goes through a String before Boolean.Parse, so a missing value throws
            ' and the whole command is dropped. A ParamList that is not an array gives Nothing and
            ' the command is then treated as having no parameters.
            cmd = New RemotingCommand(Boolean.Parse(CType(hash("IsPersistent"), String)), TryCast(hash("CommandString"), String), Nothing, TryCast(hash(PARAM_LIST), ArrayList))
        Catch e As Exception
        End Try
        Return cmd
    End Function


#End Region

#Region "RESPONSE AND ERROR COMMUNICATION"
    ''' <summary>
    ''' cmd must not be Nothing, since its command string is read. The error goes out through the
    ''' same SendResponse path as normal replies.
    ''' </summary>
    Private Shared Sub SendError(ByVal type As ErrorType, ByVal cmd As RemotingCommand)
        Dim ht As New Hashtable()
        ht.Add("ERROR_TYPE", type)
        ht.Add("CMD_STRING", cmd.commandString)
        Dim cmdResp As New RemotingCommandResponse(ERROR_ID, ht)
        SendResponse(cmdResp)
    End Sub

    'Encodes cmdResp Json and dispatches it down the pipe
    Private Shared Sub SendResponse(ByVal cmdResp As RemotingCommandResponse)
        ' The outgoing object always has exactly two keys, ID and ParamList. ParamList can be
        ' Nothing for events that carry no data.
        If cmdResp Is Nothing Then
            Return
        End If
        Dim hash As New Hashtable()
        Dim jsonSer As String = String.Empty
        hash.Add(ID, cmdResp.CommandID)
        hash.Add(PARAM_LIST, cmdResp.Response)
        Try
            ' A failed encode raises OnError here and again at the empty check below, since
            ' jsonSer stays empty.
            jsonSer = JSON.JsonEncode(hash)
        Catch e As Exception
            RaiseEvent OnError("JSON ENCODING FAILED")
        End Try
        If String.IsNullOrEmpty(jsonSer) Then
            RaiseEvent OnError("JSON ENCODING FAILED - IS NULL OR EMPTY")
            Return
        End If
        SendData(jsonSer)
    End Sub

    ''' <summary>
    ''' Sends UTF-16 bytes, the same encoding that charDecoder expects on the read side.
    ''' </summary>
    Private Shared Sub SendData(ByVal message As String)
        ' Events that come before the connection have no stream to go to.
        If String.IsNullOrEmpty(message) OrElse netStr Is Nothing Then
            Return
        End If
        Try
            Dim bytesMsg As Byte() = Encoding.Unicode.GetBytes(message)
            ' Device events and answers are sent from several threads; one message at a time.
            SyncLock netStr
                ' A write failure ends the session the same way a read failure does.
                netStr.Write(bytesMsg, 0, bytesMsg.Length)
                netStr.Flush()
            End SyncLock
        Catch e As Exception
            SendExitCommand()
        End Try
    End Sub

#End Region

#Region "CONNECTION MANAGEMENT"

    ''' <summary>
    ''' After the first call, handlers are removed so no further device events reach the dead
    ''' stream. Later calls return at once, whichever of the read, write, connect or exit paths they
    ''' come from.
    ''' </summary>
    Private Shared Sub SendExitCommand()
        If exiting Then
            Return
        End If
        RemoveHandlers()
        RaiseEvent OnExit()
        ' Set only after OnExit has been raised, so a call made from inside an OnExit handler
        ' would still pass the check above.
        exiting = True
    End Sub

#End Region

    ''' <summary>
    ''' Picks the first address whose family is not IPv6, in list order. The result is Nothing when
    ''' the list holds only IPv6 addresses or is empty.
    ''' </summary>
    Private Shared Function GetFirstIpv4Address(ByVal addresses As IPAddress()) As IPAddress
        Dim ipV4Addr As IPAddress = Nothing
        For Each address As IPAddress In addresses
            If address.AddressFamily <> AddressFamily.InterNetworkV6 Then
                ipV4Addr = address
                Exit For
            End If
        Next
        Return ipV4Addr
    End Function

End Class
