' Exposes the device's features as static members that each turn into DeviceIoControl calls on one
' driver handle, opened once when the class is first used. Reads go through GetStructVal, which
' allocates unmanaged memory of the structure's marshalled size, passes it to the driver as the
' output buffer and marshals the result back into a managed value. Writes go through SetStructVal,
' which zeroes a buffer of the value's marshalled size, marshals the value into it and passes it
' as the input buffer. RegisterIO, ReadEEPROM, the power signal helpers, BrailleOutput and the
' device map calls build their buffers by hand in the same way. Every allocated buffer is released
' in a Finally block. The nested BrailleDisplayModeLow class uses the same handle and helpers for
' the braille display mode ioctls.
Imports System
Imports System.Runtime.InteropServices
Imports VarioLib.NativeMethods
Imports VarioLib.NativeStructures
Imports VarioLib.NativeConstants
Imports Microsoft.WindowsCE.Forms

'***********************************************************************
'<summary>
'Provides low level access to device
'</summary>
'***********************************************************************
Public Class DriverAPI

    ''' <summary>
    ''' Opened once, on first use of the class, with read and write access and shared read and write
    ''' so other openers of the device are not locked out. OPEN_EXISTING means the call only
    ''' succeeds if the driver's device already exists. Every ioctl in this class, including those
    ''' in the nested class, is sent through this one shared handle.
    ''' </summary>
    Private Shared drvHnd As IntPtr = CreateFile("VAU1:", GENERIC_READ Or GENERIC_WRITE, _
        FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps callers from creating instances.
    ''' </summary>
    Private Sub New()
    End Sub

    #Region "IO registration (low level API)"
    
    '***********************************************************************
    '<summary>
    'Registers application for receiving messages from driver
    '</summary>
    '***********************************************************************

    Friend Shared Sub RegisterIO(ByVal MsgQueue As IntPtr, ByVal Options As Integer)
        
        ' The parameter block is built on the managed side and then copied into unmanaged memory,
        ' because the driver only accepts a raw pointer.
        Dim pParamStructPtr As IntPtr
        'create an instance of the PARAM structure
        Dim pStruct As REGISTER_IO_PARAMS
        ' The caller's message queue handle and option flags are the only two fields sent to the
        ' driver.
        pStruct.msg_queue = MsgQueue
        pStruct.options = Options
        'Instantiate the structure
        Dim StructSize As Integer = Marshal.SizeOf(pStruct)
        ' The buffer is allocated before the Try, so the Finally block always has a real pointer
        ' to free.
        pParamStructPtr = Marshal.AllocHGlobal(StructSize)
        Try
            ' fDeleteOld is False because the newly allocated buffer holds no earlier structure
            ' whose references would need releasing.
            Marshal.StructureToPtr(pStruct, pParamStructPtr, False)
            'Call device io control
            DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_REGISTER_IO, pParamStructPtr, _
                    StructSize, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)
        Catch ex As Exception

        Finally
            ' Runs whether or not DeviceIoControl succeeded, so the unmanaged block is never left
            ' behind.
            Marshal.FreeHGlobal(pParamStructPtr)

        End Try

    End Sub

    '***********************************************************************
    '<summary>
    'Unregisters application from receiving messages from driver
    '</summary>
    '***********************************************************************
    Friend Shared Sub UnregisterIO()
        ' No input or output buffer is passed; the ioctl code alone carries the request.
        DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_UNREGISTER_IO, _
                 IntPtr.Zero, 0, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)

    End Sub

    #End Region

    #Region "Low level API"

    '***********************************************************************
    '<summary>
    'Driver and device information
    '</summary>
    '***********************************************************************
    Friend Shared ReadOnly Property DeviceInfo() As DEVICE_INFO_PARAMS
        Get
            ' Driver and device data come back in one structure.
            Return GetStructVal(Of DEVICE_INFO_PARAMS)(IOCTL_BPD_GET_DEVICE_INFO)
        End Get

    End Property

    '***********************************************************************
    '<summary>
    'Serial number
    '</summary>
    '***********************************************************************
    Friend Shared Property DeviceSerialNumber() As Byte()
        Get
            ' Reads the whole DEVICE_SERIAL_NUMBER structure and returns only its byte array.
            Return GetStructVal(Of DEVICE_SERIAL_NUMBER)(IOCTL_BPD_GET_DEVICE_SERIAL_NUMBER).Value

        End Get
        Set(ByVal value As Byte())
            ' The set path builds a complete structure, not just the bytes, because the driver
            ' takes the whole DEVICE_SERIAL_NUMBER layout.
            Dim SerialNum As New DEVICE_SERIAL_NUMBER
            ' The serial number field is eight bytes long and starts at zero, so no stale data
            ' travels with it.
            SerialNum.Value = New Byte() {0, 0, 0, 0, 0, 0, 0, 0}
            ' Size holds the marshalled byte count of the entire structure, Size field included.
            SerialNum.Size = Marshal.SizeOf(SerialNum)
            ' Exactly eight bytes are copied, so the given array must have at least eight elements
            ' or Array.Copy throws ArgumentException; any bytes past the eighth are ignored.
            Array.Copy(value, 0, SerialNum.Value, 0, SerialNum.Value.Length)
            SetStructVal(IOCTL_BPD_SET_DEVICE_SERIAL_NUMBER, SerialNum)
        End Set
    End Property

    '***********************************************************************
    '<summary>
    'PCB serial number
    '</summary>
    '***********************************************************************
    Friend Shared Property PCBSerialNumber() As Byte()
        Get
            ' Same pattern as the device serial number, but it uses the PCB ioctl and structure.
            Return GetStructVal(Of PCB_SERIAL_NUMBER)(IOCTL_BPD_GET_PCB_SERIAL_NUMBER).Value

        End Get
        Set(ByVal value As Byte())
            Dim SerialNumPCB As New PCB_SERIAL_NUMBER
            ' Eight zeroed bytes, filled from the first eight bytes of value on the next lines.
            SerialNumPCB.Value = New Byte() {0, 0, 0, 0, 0, 0, 0, 0}
            SerialNumPCB.Size = Marshal.SizeOf(SerialNumPCB)
            ' As with the device serial number, a value shorter than eight bytes makes Array.Copy
            ' throw before anything is sent.
            Array.Copy(value, 0, SerialNumPCB.Value, 0, SerialNumPCB.Value.Length)
            SetStructVal(IOCTL_BPD_SET_PCB_SERIAL_NUMBER, SerialNumPCB)
        End Set
    End Property

    '***********************************************************************
    '<summary>
    'Read EEPROM
    '</summary>
    '***********************************************************************
    Friend Shared Function ReadEEPROM() As Byte()
        
        ' The structure is used here only for its size and as the holder of the returned array; it
        ' is never marshalled into the buffer.
        Dim EEP As New EEPROM_DATA
        ' A 1024-byte managed array receives the raw EEPROM image.
        EEP.Value = New Byte(1023) {}
        
        Dim pStructPtr As IntPtr = IntPtr.Zero
        Try
            Dim StructSize, ioctl As Integer
            ' The buffer size is the marshalled size of EEPROM_DATA, and that same count is both
            ' the output buffer length given to the driver and the number of bytes copied back.
            StructSize = Marshal.SizeOf(EEP)
            pStructPtr = Marshal.AllocHGlobal(StructSize)
            ioctl = IOCTL_BPD_READ_EEPROM
            ' Output-only request: there is no input buffer, and the driver writes the EEPROM
            ' contents into pStructPtr.
            Dim success As Boolean = DeviceIoControl(DriverAPI.drvHnd, ioctl, _
                    IntPtr.Zero, 0, pStructPtr, StructSize, IntPtr.Zero, IntPtr.Zero)

            If success Then
                ' Raw bytes are copied straight into the managed array instead of going through
                ' PtrToStructure, so the result is the buffer image starting at offset 0.
                Marshal.Copy(pStructPtr, EEP.Value, 0, StructSize)
                Return EEP.Value
            Else
                ' A failed request becomes an exception that names the ioctl code, the same
                ' message format the generic helpers use.
                Throw New Exception(String.Format("DeviceIoControl failed for ioctl: {0}", ioctl))
            End If
        Catch ex As Exception

            ' Rethrows with the original stack, so the caller still sees the failure while the
            ' Finally frees the buffer.
            Throw
        Finally
            Marshal.FreeHGlobal(pStructPtr)
        End Try

    End Function

    #End Region

    #Region "Vibration motor power"

    '***********************************************************************
    '<summary>
    'Vibration motor power
    '</summary>
    '***********************************************************************

    Friend Shared Property MotorPower() As Boolean
        Get
            ' POWER_PARAMS wraps a single Boolean, and its Value field is the motor's on or off
            ' state.
            Return GetStructVal(Of POWER_PARAMS)(IOCTL_BPD_MOTOR_VIBRATE_GET_POWER).Value
        End Get
        Set(ByVal value As Boolean)
            ' The set path wraps the Boolean the same way and sends it through the zeroing
            ' SetStructVal.
            Dim power As New POWER_PARAMS
            power.Value = value
            SetStructVal(IOCTL_BPD_MOTOR_VIBRATE_SET_POWER, power)
        End Set
    End Property



    #End Region

    #Region "Power signals"
    ''' <summary>
    ''' Reads one Boolean power signal by means of an output-only ioctl.
    ''' </summary>
    Private Shared Function GetSignalLevel(ByVal IOCTL As Integer) As Boolean
        ' Result starts as a default structure, so if the read fails or throws, the method returns
        ' the default Value, False. A False result therefore means either that the signal is off
        ' or that it could not be read.
        Dim Result As New POWER_PARAMS()
        Dim pStructPtr As IntPtr
        Dim StructSize As Integer = Marshal.SizeOf(Result)
        ' Allocated before the Try so that the Finally can always free it.
        pStructPtr = Marshal.AllocHGlobal(StructSize)
        Try
            Dim success As Boolean = DeviceIoControl(DriverAPI.drvHnd, IOCTL, _
                        IntPtr.Zero, _
                        0, pStructPtr, StructSize, IntPtr.Zero, IntPtr.Zero)

            If success Then
                ' The buffer is marshalled back only when the driver reports success; otherwise
                ' Result keeps its default.
                Result = CType(Marshal.PtrToStructure(pStructPtr, Result.GetType), POWER_PARAMS)
            End If
        Catch ex As Exception


        Finally
            Marshal.FreeHGlobal(pStructPtr)
        End Try

        ' Returned outside the Try, so the method gives back a Boolean on every path.
        Return Result.Value
    End Function


    ''' <summary>
    ''' The ioctl here is input-only: the level is passed in and nothing is read back. Returns
    ''' whether the driver took it.
    ''' </summary>
    Private Shared Function SetSignalLevel(ByVal IOCTL As Integer, ByVal Value As Boolean) As Boolean
        ' The requested level is packed into the same POWER_PARAMS layout that GetSignalLevel
        ' reads.
        Dim Power As New POWER_PARAMS()
        Power.Value = Value
        Dim pStructPtr As IntPtr
        Dim StructSize As Integer = Marshal.SizeOf(Power)
        pStructPtr = Marshal.AllocHGlobal(StructSize)
        ' success starts as False, so an exception anywhere in the Try still makes the method
        ' return False.
        Dim success As Boolean = False

        Try
            ' fDeleteOld is False because the newly allocated buffer has never held a structure.
            Marshal.StructureToPtr(Power, pStructPtr, False)
            success = DeviceIoControl(DriverAPI.drvHnd, IOCTL, _
                 pStructPtr, _
                 StructSize, _
                 IntPtr.Zero, _
                 0, _
                 IntPtr.Zero, _
                 IntPtr.Zero)

        Catch ex As Exception

        Finally
            Marshal.FreeHGlobal(pStructPtr)
        End Try
        Return success
    End Function
    
    '***********************************************************************
    '<summary>
    'Signal for the braille display power
    '</summary>
    '***********************************************************************
    Friend Shared Property BrailleDisplayPower() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)
            ' The Boolean that SetSignalLevel returns is discarded, so a write the driver rejects
            ' does not reach the caller.
            SetSignalLevel(IOCTL_BPD_BRAILLE_SET_POWER, value)
        End Set

    End Property
    '***********************************************************************
    '<summary>
    'Signal for the mute control of the audio output
    '</summary>
    '***********************************************************************
    Friend Shared WriteOnly Property AudioMute() As Boolean
        Set(ByVal value As Boolean)
            ' The value is passed through SetSignalLevel exactly as given, and the result is
            ' discarded.
            SetSignalLevel(IOCTL_BPD_AUDIO_TOGGLE_MUTE, value)

        End Set
    End Property

    '***********************************************************************
    '<summary>
    'Signal for the power of the usb host
    '</summary>
    '***********************************************************************
    Friend Shared Property USBHostPower() As Boolean
        Get
            ' Because GetSignalLevel returns False on failure, a failed read looks the same as the
            ' power being off.
            Return GetSignalLevel(IOCTL_BPD_USB_HOST_GET_POWER)
        End Get
        Set(ByVal value As Boolean)
            ' Write and read use separate ioctl codes for the same signal.
            SetSignalLevel(IOCTL_BPD_USB_HOST_SET_POWER, value)

        End Set
    End Property

    '***********************************************************************
    '<summary>
    'Signal for the power of the bluetooth
    '</summary>
    '***********************************************************************
    Friend Shared Property BluetoothPower() As Boolean
        Get
            ' Same pairing as the USB host power, with the Bluetooth get and set ioctls.
            Return GetSignalLevel(IOCTL_BPD_BLUETOOTH_GET_POWER)

        End Get
        Set(ByVal value As Boolean)
            SetSignalLevel(IOCTL_BPD_BLUETOOTH_SET_POWER, value)

        End Set

    End Property
    
    #End Region


    #Region "System power"

    '***********************************************************************
    '<summary>
    'Shut down the device
    '</summary>
    '***********************************************************************
    Friend Shared Sub ShutDown()
        ' No buffers are passed, and the call's result is not examined.
        DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_SHUT_DOWN, IntPtr.Zero, 0, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)

    End Sub

    '***********************************************************************
    '<summary>
    'Restarts the device
    '</summary>
    '***********************************************************************
    Friend Shared Sub Restart(ByVal Timeout As Integer, Optional ByVal RecoveryMode As Boolean = False)
        ' Timeout is not passed to the driver; only RecoveryMode picks which ioctl is sent.
        If RecoveryMode Then
            ' Recovery mode and a normal restart differ only in the ioctl code.
            DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_RESTART_IN_RECOVERY_MODE, _
                                      IntPtr.Zero, 0, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)
        Else
            ' Plain restart request with no input or output buffer.
            DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_RESTART, _
                                      IntPtr.Zero, 0, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)
        End If
    End Sub


    '***********************************************************************
    '<summary>
    'Puts the device to suspend state
    '</summary>
    '***********************************************************************

    Friend Shared Sub Suspend()

        ' Goes through the operating system's power manager, not the driver handle. The name
        ' argument is null, the target is the suspend state, and POWER_FORCE requests the
        ' transition without waiting for applications to agree.
        SetSystemPowerState(0, PM_POWER_STATE.POWER_STATE_SUSPEND, POWER_FORCE)

    End Sub


    '***********************************************************************
    '<summary>
    'Inactivity ON timeout
    '</summary>
    '***********************************************************************
    Friend Shared Property SystemPowerTimeout() As Integer
        Get
            Try
                ' GetStructVal throws whenever the driver rejects the request, so the Catch covers
                ' driver failures as well as marshalling errors.
                Return GetStructVal(Of Integer)(IOCTL_BPD_GET_HALT_COUNTER)
            Catch ex As Exception
                ' -1 signals to the caller that the value could not be read, as opposed to a real
                ' counter value.
                Return -1

            End Try
        End Get
        Set(ByVal value As Integer)
            Try
                ' The Integer is marshalled as a bare four-byte input buffer, with no wrapping
                ' structure.
                SetStructVal(IOCTL_BPD_SET_HALT_COUNTER, value)
            Catch ex As Exception
               

            End Try

        End Set
    End Property


    #End Region

    #Region "Braille display"

    '***********************************************************************
    '<summary>
    'The braille calibration data
    '</summary>
    '***********************************************************************
    Friend Shared Property BrailleCalibrationData() As Braille.BrailleCalibrationInfo
        Get
            ' Filled field by field from the driver's layout, so the public type never has to
            ' match the native structure.
            Dim result As Braille.BrailleCalibrationInfo
            ' The driver structure is copied field by field into the public calibration type.
            Dim calData As BRAILLE_CALIBRATION_DATA = GetStructVal(Of BRAILLE_CALIBRATION_DATA)(IOCTL_BPD_GET_BRAILLE_CALIBRATION_DATA)
            ' Each native calibration field is copied into the matching public field; the property
            ' does no scaling or conversion.
            result.ValueFor160V = calData.Calibration_160V
            result.ValueFor200V = calData.Calibration_200V
            result.Pressure = calData.DotsPressure
            result.Calibrated = calData.Calibrated
            Return result

        End Get
        Set(ByVal value As Braille.BrailleCalibrationInfo)
            ' The set path rebuilds the native structure and stamps its marshalled size into Size,
            ' as the serial number setters do.
            Dim calData As New BRAILLE_CALIBRATION_DATA
            calData.Size = Marshal.SizeOf(calData)
            ' CByte narrows each value to one byte. A numeric value outside 0 to 255 raises
            ' OverflowException before anything reaches the driver.
            calData.Calibration_160V = CByte(value.ValueFor160V)
            calData.Calibration_200V = CByte(value.ValueFor200V)
            calData.DotsPressure = CByte(value.Pressure)
            calData.Calibrated = CByte(value.Calibrated)
            SetStructVal(IOCTL_BPD_SET_BRAILLE_CALIBRATION_DATA, calData)

        End Set
    End Property

    '***********************************************************************
    '<summary>
    'Dots pressure
    '</summary>
    '***********************************************************************
    Friend Shared Property BrailleDotPressure() As Integer
        Get
            ' Both directions wrap the value in BRAILLE_DOT_STRENGTH.
            Return GetStructVal(Of BRAILLE_DOT_STRENGTH)(IOCTL_BPD_BRAILLE_GET_DOT_PRESSURE).Value
        End Get
        Set(ByVal value As Integer)
            ' The Integer pressure is wrapped in BRAILLE_DOT_STRENGTH for the set ioctl.
            Dim pressure As New BRAILLE_DOT_STRENGTH
            pressure.Value = value
            SetStructVal(IOCTL_BPD_BRAILLE_SET_DOT_PRESSURE, pressure)
        End Set
    End Property

    '***********************************************************************
    '<summary>
    'Outputs a Brlscreen
    '</summary>
    '***********************************************************************
    Friend Shared Sub BrailleOutput(ByVal Dots As Byte(), ByVal text As String, Optional ByVal Async As Boolean = True)

        ' Builds one output frame from dot patterns and accompanying text.
        Dim brailleData As New BRAILLE_DATA
        ' The dot field is always 40 bytes, however many cells the caller passes.
        brailleData.dots = New Byte(39) {}
        ' At most 40 bytes are copied. For example, 32 dot bytes fill cells 0 to 31 and leave 32
        ' to 39 at zero, while 50 bytes are cut to the first 40.
        Array.Copy(Dots, 0, brailleData.dots, 0, Math.Min(Dots.Length, 40))
        ' The text is marshalled according to the string layout that BRAILLE_DATA declares.
        brailleData.text = text


        'set / get our IOCTL codes and allocate some memory
        Dim pParamStructPtr As IntPtr = IntPtr.Zero
        Try
            ' The buffer is sized from the filled structure, so the dot array and text field are
            ' included in the count.
            Dim StructSize As Integer = Marshal.SizeOf(brailleData)
            pParamStructPtr = Marshal.AllocHGlobal(StructSize)
            Marshal.StructureToPtr(brailleData, pParamStructPtr, True)
            ' The two modes differ only in the ioctl code.
            If Async Then
                ' The asynchronous variant uses a different ioctl code; the buffer and the sizes
                ' are the same.
                DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_BRAILLE_OUTPUT_ASYNC, _
                    pParamStructPtr, _
                    StructSize, _
                    IntPtr.Zero, _
                    0, _
                    IntPtr.Zero, _
                    IntPtr.Zero)
            Else
                DeviceIoControl(DriverAPI.drvHnd, IOCTL_BPD_BRAILLE_OUTPUT, _
                    pParamStructPtr, _
                    StructSize, _
                    IntPtr.Zero, _
                    0, _
                    IntPtr.Zero, _
                    IntPtr.Zero)
            End If

        Catch ex As Exception

        Finally
            ' The pointer is checked because an exception during sizing or allocation would leave
            ' it at IntPtr.Zero.
            If pParamStructPtr <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pParamStructPtr)
            End If
        End Try
    End Sub

    #End Region

    #Region "Keys"

    '***********************************************************************
    '<summary>
    'Mode switch is ON?
    '</summary>
    '***********************************************************************
    Friend Shared ReadOnly Property ModeSwitchON() As Boolean
        Get
            ' The driver returns a plain Integer, and any nonzero value counts as switched on.
            Dim result As Integer = GetStructVal(Of Integer)(IOCTL_BPD_GET_MODE_SWITCH_KEY_STATUS)
            If result <> 0 Then
                Return True
            Else
                Return False
            End If

        End Get

    End Property

    '***********************************************************************
    '<summary>
    'Lock switch is ON?
    '</summary>
    '***********************************************************************
    Friend Shared ReadOnly Property LockSwitchOn() As Boolean
        Get
            ' Same rule as the mode switch: zero means off and any other value means on.
            Dim result As Integer = GetStructVal(Of Integer)(IOCTL_BPD_GET_LOCK_SWITCH_KEY_STATUS)
            If result <> 0 Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    '***********************************************************************
    '<summary>
    'Gets a device keys
    '</summary>
    '***********************************************************************
    Friend Shared ReadOnly Property Keys() As Byte()
        Get
            ' The device key state is returned as raw bytes.
            Return GetStructVal(Of DEV_KEYS)(IOCTL_BPD_GET_DEV_KEYS).Keys

        End Get
    End Property

    '***********************************************************************
    '<summary>
    'Sets key translation for a category
    '</summary>
    '***********************************************************************
    Friend Shared Sub SetKeyMap(ByVal cat As KeyMapping.KeyCategory, ByVal map As Integer())
        ' Builds a fixed-size map for a single key category.
        Dim keyMap As New KEY_MAP
        ' The native map array always has MAX_KEY_MAP_LENGTH entries, whatever length the caller
        ' passes.
        keyMap.map = New Integer(MAX_KEY_MAP_LENGTH - 1) {}
        ' Entries past MAX_KEY_MAP_LENGTH are dropped, and unused slots stay zero.
        Array.Copy(map, 0, keyMap.map, 0, Math.Min(map.Length, MAX_KEY_MAP_LENGTH))
        keyMap.keyCat = cat
        ' Tells the driver how many leading entries are valid. For example, a five-element map
        ' gives a length of 5 followed by zeros in the remaining slots.
        keyMap.actualMapLength = Math.Min(map.Length, MAX_KEY_MAP_LENGTH)
        SetStructVal(IOCTL_BPD_SET_KEY_MAP, keyMap)


    End Sub

    '***********************************************************************
    '<summary>
    'Gets keys map for a category
    '</summary>
    '***********************************************************************
    Friend Shared Function GetKeyMap(ByVal cat As KeyMapping.KeyCategory) As Integer()
        ' The category goes into the structure before the call because the driver reads it from
        ' the buffer it is about to fill.
        Dim keyMap As New KEY_MAP
        keyMap.keyCat = cat
        keyMap.map = New Integer(MAX_KEY_MAP_LENGTH - 1) {}
        ' The length starts at the full array capacity, and the driver overwrites it with the real
        ' count.
        keyMap.actualMapLength = keyMap.map.Length
        ' Uses the ByRef overload, which marshals keyMap into the buffer first so the driver can
        ' see keyCat, then copies the driver's reply back into keyMap.
        GetStructVal(Of KEY_MAP)(IOCTL_BPD_GET_KEY_MAP, keyMap)
        ' Cuts the array to the length the driver reported; for example, a reported length of 12
        ' returns only the first 12 entries.
        Array.Resize(keyMap.map, keyMap.actualMapLength)
        Return keyMap.map

    End Function

    '***********************************************************************
    '<summary>
    'Gets/sets the thumb keys map
    '</summary>
    '***********************************************************************
    Friend Shared Property ThumbKeyMapping() As KeyMapping.ThumbKeyMap
        Get

            ' The thumb key map is wrapped in THUMB_KEY_MAP.
            Return GetStructVal(Of THUMB_KEY_MAP)(IOCTL_BPD_GET_THUMB_KEY_MAP).map

        End Get
        Set(ByVal value As KeyMapping.ThumbKeyMap)
            ' The thumb key map is wrapped in THUMB_KEY_MAP for the set ioctl, matching the get
            ' path.
            Dim map As New THUMB_KEY_MAP
            map.map = value
            SetStructVal(IOCTL_BPD_SET_THUMB_KEY_MAP, map)
        End Set
    End Property

    '***********************************************************************
    '<summary>
    'Defines the debounce time for the keys
    '</summary>
    '***********************************************************************
    Friend Shared Property KeysDebounceTime() As UInteger
        Get
            ' The driver reads and writes the debounce time as a raw UInteger.
            Return GetStructVal(Of UInteger)(IOCTL_BPD_GET_CPLD_DEBOUNCE_TIME)
        End Get
        Set(ByVal value As UInteger)
            ' The UInteger is sent as a bare four-byte input buffer.
            SetStructVal(IOCTL_BPD_SET_CPLD_DEBOUNCE_TIME, value)
        End Set
    End Property
    #End Region

    #Region "Battery"

    '***********************************************************************
    '<summary>
    'Gets all battery parameters
    '</summary>
    '***********************************************************************
    Friend Shared ReadOnly Property BatteryParameters() As BATTERY_PARAMS
        Get
            ' Every battery field comes back from a single ioctl.
            Return GetStructVal(Of BATTERY_PARAMS)(IOCTL_BPD_GET_BATTERY_PARAMS)

        End Get
    End Property

    '***********************************************************************
    '<summary>
    'Forces the battery to discharge
    '</summary>
    '***********************************************************************
    Friend Shared Sub BatteryStartDischarge()

        ' Start and stop share one ioctl and differ only in Value: True starts the forced
        ' discharge.
        Dim val As New POWER_PARAMS
        ' True on this ioctl starts the forced discharge.
        val.Value = True
        ' SetStructVal throws if the driver rejects the request, so a failure reaches the caller.
        SetStructVal(IOCTL_BPD_BATTERY_SET_DISCHARGE, val)
    End Sub

    '***********************************************************************
    '<summary>
    'Stops forced battery discharge
    '</summary>
    '***********************************************************************

    Friend Shared Sub BatteryStopDischarge()
        ' False on the same ioctl ends the forced discharge.
        Dim val As New POWER_PARAMS
        ' False on the shared discharge ioctl ends the forced discharge.
        val.Value = False
        SetStructVal(IOCTL_BPD_BATTERY_SET_DISCHARGE, val)


    End Sub
    #End Region

    #Region "Braille display mode low level class"
    ''' <summary>
    ''' This groups the braille display mode ioctls behind shared members.
    ''' </summary>
    Friend Class BrailleDisplayModeLow
        ''' <summary>
        ''' Input-only: the setup structure is marshalled into a zeroed buffer and handed to the
        ''' driver.
        ''' </summary>
        Public Shared Sub Start(ByVal value As BRLDISP_MODE_SETUP)
            SetStructVal(IOCTL_BPD_BRLDISP_MODE_START, value)
        End Sub

        ''' <summary>
        ''' Sent with no buffers, using the outer class's shared handle directly, and the result is
        ''' not examined.
        ''' </summary>
        Public Shared Sub [Stop]()
            DeviceIoControl(drvHnd, IOCTL_BPD_BRLDISP_MODE_STOP, _
                            IntPtr.Zero, 0, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)
        End Sub

        ''' <summary>
        ''' Read through the generic output-only helper, so a rejected request raises an exception.
        ''' </summary>
        Public Shared ReadOnly Property Status() As BRLDISP_MODE_STATUS
            Get
                Return GetStructVal(Of BRLDISP_MODE_STATUS)(IOCTL_BPD_BRLDISP_MODE_GET_STATUS)
            End Get

        End Property

        ''' <summary>
        ''' Looks up the address mapped to a channel.
        ''' </summary>
        Public Shared Function GetDeviceMap(ByVal channel As BrailleDisplayMode.Channels) As Long
            Dim pParamStructPtr As IntPtr = IntPtr.Zero
            Try
                Dim pStruct As New BRLDISP_MODE_DEV_MAP
                ' The channel goes into the buffer before the call; the buffer is passed only as
                ' output, so the driver reads the channel from the memory it then fills.
                pStruct.UserChannel = channel
                Dim StructSize As Integer = Marshal.SizeOf(pStruct)
                pParamStructPtr = Marshal.AllocHGlobal(StructSize)

                ' Writes the request fields into the same buffer that will receive the reply.
                Marshal.StructureToPtr(pStruct, pParamStructPtr, True)

                If Not DeviceIoControl(drvHnd, IOCTL_BPD_BRLDISP_MODE_GET_DEV_MAP, IntPtr.Zero, _
                             0, pParamStructPtr, StructSize, IntPtr.Zero, _
                             IntPtr.Zero) Then
                    ' Unlike the power signal helpers, a failed lookup raises an exception instead
                    ' of returning a default.
                    Throw New Exception("Could not get device map")

                End If

                ' The driver's reply overwrites pStruct entirely, and only BTAddress is returned.
                pStruct = CType(Marshal.PtrToStructure(pParamStructPtr, GetType(BRLDISP_MODE_DEV_MAP)), BRLDISP_MODE_DEV_MAP)

                Return pStruct.BTAddress



            Catch ex As Exception

                ' Rethrown unchanged; the Finally below still frees the buffer.
                Throw

            Finally
                ' Allocation happens inside the Try, so the pointer can still be zero when the
                ' Finally runs.
                If (pParamStructPtr <> IntPtr.Zero) Then
                    Marshal.FreeHGlobal(pParamStructPtr)
                End If
            End Try

        End Function

       

        ''' <summary>
        ''' The same ioctl runs in the other direction here. The address is filled and the
        ''' channel is None, so the driver returns the channel mapped to that address.
        ''' </summary>
        Public Shared Function GetDeviceMap(ByVal address As Long) As BrailleDisplayMode.Channels
            Dim pParamStructPtr As IntPtr = IntPtr.Zero
            Try
                Dim pStruct As New BRLDISP_MODE_DEV_MAP
                pStruct.UserChannel = BrailleDisplayMode.Channels.None
                ' The swap flag is cleared explicitly so that the lookup request carries no swap
                ' request.
                pStruct.SwapChannels = 0
                pStruct.BTAddress = address
                Dim StructSize As Integer = Marshal.SizeOf(pStruct)
                pParamStructPtr = Marshal.AllocHGlobal(StructSize)

                ' As in the channel overload, the request travels in the buffer that is passed as
                ' output.
                Marshal.StructureToPtr(pStruct, pParamStructPtr, True)

                If Not DeviceIoControl(drvHnd, IOCTL_BPD_BRLDISP_MODE_GET_DEV_MAP, IntPtr.Zero, _
                             0, pParamStructPtr, StructSize, IntPtr.Zero, _
                             IntPtr.Zero) Then
                    Throw New Exception("Could not get device map")

                End If

                pStruct = CType(Marshal.PtrToStructure(pParamStructPtr, GetType(BRLDISP_MODE_DEV_MAP)), BRLDISP_MODE_DEV_MAP)

                ' Only the channel that the driver wrote back is returned.
                Return pStruct.UserChannel


            Catch ex As Exception

                Throw
            Finally
                If (pParamStructPtr <> IntPtr.Zero) Then
                    Marshal.FreeHGlobal(pParamStructPtr)
                End If
            End Try
        End Function

        ''' <summary>
        ''' This stores a channel-to-address mapping, plus the swap flag.
        ''' </summary>
        Public Shared Sub SetDeviceMap(ByVal chan As BrailleDisplayMode.Channels, ByVal address As Long, ByVal swapChannels As Boolean)
            Dim pParamStructPtr As IntPtr = IntPtr.Zero
            Try
                Dim pStruct As New BRLDISP_MODE_DEV_MAP
                pStruct.UserChannel = chan
                ' The flag starts at 0 and becomes 1 only when swapChannels is True, so the driver
                ' sees an integer and never a marshalled Boolean.
                pStruct.SwapChannels = 0
                pStruct.BTAddress = address
                If swapChannels Then
                    pStruct.SwapChannels = 1
                End If

                Dim StructSize As Integer = Marshal.SizeOf(pStruct)
                pParamStructPtr = Marshal.AllocHGlobal(StructSize)

                ' This call, unlike the two lookups, sends the filled buffer as input and asks for
                ' no output.
                Marshal.StructureToPtr(pStruct, pParamStructPtr, True)

                If Not DeviceIoControl(drvHnd, IOCTL_BPD_BRLDISP_MODE_SET_DEV_MAP, pParamStructPtr, _
                             StructSize, IntPtr.Zero, 0, IntPtr.Zero, _
                             IntPtr.Zero) Then
                    ' A rejected mapping raises an exception, which is rethrown to the caller
                    ' after the buffer is freed.
                    Throw New Exception("Could not set device map")

                End If

            Catch ex As Exception

                Throw
            Finally
                If (pParamStructPtr <> IntPtr.Zero) Then
                    Marshal.FreeHGlobal(pParamStructPtr)
                End If
            End Try
        End Sub
    End Class
    #End Region

    #Region "Braille emulation mode"

    '***********************************************************************
    '<summary>
    'Gets/sets the dev emulation mode
    '</summary>
    '***********************************************************************
    Friend Shared Property DeviceEmulationMode() As BrailleDisplayMode.DeviceEmulationMode
        Get
            ' The enum is marshalled as its underlying integer.
            Return GetStructVal(Of BrailleDisplayMode.DeviceEmulationMode)(IOCTL_BPD_DEVICE_EMULATION_GET)

        End Get
        Set(ByVal value As BrailleDisplayMode.DeviceEmulationMode)
            ' The enum goes through SetStructVal, which marshals it as its underlying integer.
            SetStructVal(IOCTL_BPD_DEVICE_EMULATION_SET, value)

        End Set
    End Property

    #End Region

    #Region "Bluetooth"

    '***********************************************************************
    '<summary>
    'BT name
    '</summary>
    '***********************************************************************
    Friend Shared Property BTName() As String
        Get
            ' The name travels inside BT_NAME.
            Return GetStructVal(Of BT_NAME)(IOCTL_BPD_BLUETOOTH_GET_NAME).Name


        End Get
        Set(ByVal value As String)
            ' The name is wrapped in BT_NAME, whose declared string layout decides how it is
            ' marshalled and how long it can be.
            Dim btNameData As New BT_NAME
            btNameData.Name = value
            SetStructVal(IOCTL_BPD_BLUETOOTH_SET_NAME, btNameData)

        End Set
    End Property
    #End Region

    #Region "Low level"

    ''' <summary>
    ''' Generic reader that all simple get properties share: the ioctl fills a buffer sized to T,
    ''' and the contents are marshalled back into a T.
    ''' </summary>
    Private Shared Function GetStructVal(Of T As Structure)(ByVal ioctl As Integer) As T

        Dim pStructPtr As IntPtr = IntPtr.Zero
        Try
            ' The size comes from T's marshalled layout, so every structure passed here must
            ' declare a fixed native layout.
            Dim StructSize As Integer = Marshal.SizeOf(GetType(T))
            pStructPtr = Marshal.AllocHGlobal(StructSize)

            ' Output-only request: no input buffer, and the driver writes up to StructSize bytes
            ' into pStructPtr.
            Dim success As Boolean = DeviceIoControl(DriverAPI.drvHnd, ioctl, _
                    IntPtr.Zero, 0, pStructPtr, StructSize, IntPtr.Zero, IntPtr.Zero)

            If success Then
                ' Marshalled back only on success, so no half-filled buffer is ever returned.
                Return CType(Marshal.PtrToStructure(pStructPtr, GetType(T)), T)
            Else
                ' A failure becomes an exception naming the ioctl code, so callers never receive a
                ' default T.
                Throw New Exception(String.Format("DeviceIoControl failed for ioctl: {0}", ioctl))
            End If
        Catch ex As Exception

            Throw
        Finally
            Marshal.FreeHGlobal(pStructPtr)
        End Try

    End Function

    ''' <summary>
    ''' Same as the function above, except that st is first copied into the output buffer. The
    ''' driver can then read request fields, such as a key category, from the buffer it fills.
    ''' </summary>
    Private Shared Sub GetStructVal(Of T As Structure)(ByVal ioctl As Integer, ByRef st As T)
        Dim pStructPtr As IntPtr = IntPtr.Zero
        Try
            Dim StructSize As Integer = Marshal.SizeOf(GetType(T))
            pStructPtr = Marshal.AllocHGlobal(StructSize)
            ' The existing contents of st are written in before the call and replaced afterward
            ' with the driver's reply.
            Marshal.StructureToPtr(st, pStructPtr, True)
            Dim success As Boolean = DeviceIoControl(DriverAPI.drvHnd, ioctl, _
                    IntPtr.Zero, 0, pStructPtr, StructSize, IntPtr.Zero, IntPtr.Zero)

            If success Then
                ' On success the caller's variable is replaced with the structure the driver
                ' wrote.
                st = CType(Marshal.PtrToStructure(pStructPtr, GetType(T)), T)
            Else
                Throw New Exception(String.Format("DeviceIoControl failed for ioctl: {0}", ioctl))
            End If
        Catch ex As Exception
            Throw
        Finally
            Marshal.FreeHGlobal(pStructPtr)
        End Try
    End Sub

    ''' <summary>
    ''' Generic writer, Public unlike the readers: it sends one marshalled T as the input buffer.
    ''' </summary>
    Public Shared Sub SetStructVal(Of T As Structure)(ByVal ioctl As Integer, ByVal val As T)
        Dim pStructPtr As IntPtr = IntPtr.Zero
        Try
            Dim StructSize As Integer = Marshal.SizeOf(GetType(T))
            pStructPtr = Marshal.AllocHGlobal(StructSize)
            Dim i As Integer
            ' Zeroes every byte first, so padding and any bytes the marshaller skips reach the
            ' driver as zero.
            For i = 0 To StructSize - 1
                Marshal.WriteByte(pStructPtr, i, CByte(0))
            Next
            ' The value is written on top of the zeroed buffer.
            Marshal.StructureToPtr(val, pStructPtr, True)
            Dim success As Boolean = DeviceIoControl(DriverAPI.drvHnd, ioctl, _
                pStructPtr, _
                 StructSize, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero)
            ' A rejected write raises an exception naming the ioctl code, and the Finally still
            ' frees the buffer.
            If Not success Then
                Throw New Exception(String.Format("DeviceIoControl failed for ioctl: {0}", ioctl))
            End If
        Catch ex As Exception
            Throw
        Finally

            Marshal.FreeHGlobal(pStructPtr)
        End Try
    End Sub
    #End Region

End Class
