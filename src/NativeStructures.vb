' Declares the data layouts exchanged with a native driver and system APIs through interop
' marshalling: parameter blocks passed in, results read back, and event records. Sequential layout
' keeps fields in declared order so offsets follow native alignment, and private pad or reserved
' fields spell some of those gaps out explicitly. Explicit layouts that put every field at offset
' 0 model C unions, so one buffer can be viewed as whichever member the eventID field beside it
' selects. Several structures keep the raw native byte or integer private and expose a Boolean or
' enum property that converts it on read, and SYSTIME converts itself to and from a 16-byte
' little-endian array by hand.
Imports System.Runtime.InteropServices

''' <summary>
''' Serves only as a container with no members besides its nested types, so each type is referenced
''' as NativeStructures.Name from within the assembly.
''' </summary>
Public Class NativeStructures

    ''' <summary>
    ''' The two reserved fields fill bytes 2 to 7, so the 64-bit baAddress starts at offset 8:
    ''' hConnection takes 2 bytes, reserved1 2 and reserved2 4.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BASEBAND_CONNECTION
        Dim hConnection As UInt16
        Private reserved1 As UInt16
        Private reserved2 As UInt32
        Dim baAddress As Long
        Dim cDataPacketsPending As Integer
        Dim Flags As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BATTERY_CALIBRATION_DATA
        ''' <summary>
        ''' Two Integers then two bytes give 10 bytes of data, which sequential alignment rounds up
        ''' to a 12-byte structure.
        ''' </summary>
        Dim Size As Integer
        Dim Capacity As Integer
        Dim LastCycle As Byte
        Dim Calibrated As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BATTERY_CALIBRATION_PARAMS
        ''' <summary>
        ''' Each flag is one native byte and the eight bytes pack with no gaps; the Boolean
        ''' properties below read any nonzero byte as True, so a native value of 1 and one of 255
        ''' both give True.
        ''' </summary>
        Private _BatteryFull As Byte
        Private _VoltageReferenceCalibrated As Byte
        Private _MonitoringChipCalibrationComplete As Byte
        Private _MonitoringChipCalibrationRunning As Byte
        Private _BatteryLearningCapacityProcessRunning As Byte
        Private _BatteryLearningCapacityProcessComplete As Byte
        Private _BatteryDischargeProcessRunning As Byte
        Private _BatteryDischargeProcessComplete As Byte

        Public ReadOnly Property BatteryFull() As Boolean
            Get
                Return _BatteryFull <> 0
            End Get
        End Property
        Public ReadOnly Property VoltageReferenceCalibrated() As Boolean
            Get
                Return _VoltageReferenceCalibrated <> 0
            End Get
        End Property
        Public ReadOnly Property MonitoringChipCalibrationComplete() As Boolean
            Get
                Return _MonitoringChipCalibrationComplete <> 0
            End Get
        End Property
        Public ReadOnly Property MonitoringChipCalibrationRunning() As Boolean
            Get
                Return _MonitoringChipCalibrationRunning <> 0
            End Get
        End Property
        Public ReadOnly Property BatteryLearningCapacityProcessRunning() As Boolean
            Get
                Return _BatteryLearningCapacityProcessRunning <> 0
            End Get
        End Property
        Public ReadOnly Property BatteryLearningCapacityProcessComplete() As Boolean
            Get
                Return _BatteryLearningCapacityProcessComplete <> 0
            End Get
        End Property
        Public ReadOnly Property BatteryDischargeProcessRunning() As Boolean
            Get
                Return _BatteryDischargeProcessRunning <> 0
            End Get
        End Property
        Public ReadOnly Property BatteryDischargeProcessComplete() As Boolean
            Get
                Return _BatteryDischargeProcessComplete <> 0
            End Get
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BATTERY_CALIBRATION_PROCESS
        Dim _Start As Integer
        ''' <summary>
        ''' VB converts True to -1 with CType, so setting Start to True stores -1 (all bits set) in
        ''' _Start and False stores 0; POWER_PARAMS.Value stores 1 instead.
        ''' </summary>
        Public WriteOnly Property Start() As Boolean
            Set(ByVal value As Boolean)
                _Start = CType(value, Integer)
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BATTERY_PARAMS
        ''' <summary>
        ''' Offsets: the five Int16 fields take bytes 0 to 9, LifePercent and the five private flag
        ''' bytes take 10 to 15, so ActualCharge lands on the even offset 16 and ActualCapacity on
        ''' 18 with no inserted gap; padding follows at 20.
        ''' </summary>
        Dim Current As Int16
        Dim AverageCurrent As Int16
        Dim Capacity As Int16
        Dim Charge As Int16
        Dim Voltage As Int16
        Dim LifePercent As Byte
        Private _ACConnected As Byte
        Private _Charging As Byte
        Private _BatteryEmpty As Byte
        Private _LastCycle As Byte
        Private _Calibrated As Byte
        Dim ActualCharge As Int16
        Dim ActualCapacity As Int16
        Private padding As Byte
        ' "ActualCapacity" is used for Full Charge field, needed by xCal.

        Public ReadOnly Property ACConnected() As Boolean
            Get
                Return Me._ACConnected <> 0
            End Get
        End Property

        Public ReadOnly Property Charging() As Boolean
            Get
                Return Me._Charging <> 0
            End Get
        End Property
        Public ReadOnly Property BatteryEmpty() As Boolean
            Get
                Return _BatteryEmpty <> 0
            End Get
        End Property
        ''' <summary>
        ''' CType on an enum does no range check, so a native byte outside 0 to 2, such as 5, comes
        ''' back as an undefined Last_Cycle value rather than an error; callers comparing against
        ''' the three members must allow for that.
        ''' </summary>
        Public ReadOnly Property LastCycle() As Last_Cycle
            Get
                Return CType(_LastCycle, Last_Cycle)
            End Get
        End Property
        Public ReadOnly Property Calibrated() As Boolean
            Get
                Return Me._Calibrated <> 0
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Backed by Byte so the cast from the one-byte _LastCycle field is exact.
    ''' </summary>
    Friend Enum Last_Cycle As Byte
        UNKNOWN = 0
        BATTERY_FULL = 1
        BATTERY_EMPTY = 2
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BATTERY_VOLTAGE_PARAMS
        Dim Voltage As Integer
    End Structure

    ''' <summary>
    ''' Eight 16-bit fields, 16 bytes in all; having no StructLayout attribute, it relies on the VB
    ''' default of sequential layout for structures.
    ''' </summary>
    <Serializable()> _
    Public Structure SYSTIME
        Dim wYear As Int16
        Dim wMonth As Int16
        Dim wDayOfWeek As Int16
        Dim wDay As Int16
        Dim wHour As Int16
        Dim wMinute As Int16
        Dim wSecond As Int16
        Dim wMilliseconds As Int16

        ''' <summary>
        ''' Each field is built little-endian from two bytes, low byte first; for example bytes
        ''' &amp;H34 then &amp;H12 give &amp;H1234. The array must reach index Offset+15, else
        ''' IndexOutOfRangeException, and a high byte of &amp;H80 or more makes an Integer above
        ''' 32767 that CShort rejects with OverflowException while integer overflow checks are on.
        ''' </summary>
        Public Sub New(ByRef InitData As Byte(), ByVal Offset As Integer)
            Me.wYear = CShort(InitData(Offset) Or (CInt(InitData(Offset + 1)) << 8))
            Me.wMonth = CShort(InitData(Offset + 2) Or (CInt(InitData(Offset + 3)) << 8))
            Me.wDayOfWeek = CShort(InitData(Offset + 4) Or (CInt(InitData(Offset + 5)) << 8))
            Me.wDay = CShort(InitData(Offset + 6) Or (CInt(InitData(Offset + 7)) << 8))
            Me.wHour = CShort(InitData(Offset + 8) Or (CInt(InitData(Offset + 9)) << 8))
            Me.wMinute = CShort(InitData(Offset + 10) Or (CInt(InitData(Offset + 11)) << 8))
            Me.wSecond = CShort(InitData(Offset + 12) Or (CInt(InitData(Offset + 13)) << 8))
            Me.wMilliseconds = CShort(InitData(Offset + 14) Or (CInt(InitData(Offset + 15)) << 8))
        End Sub

        Public Function ToByteArray() As Byte()
            ' VB array bounds are inclusive, so (15) allocates the 16 bytes needed for eight
            ' fields.
            Dim returnValue(15) As Byte

            ' Writes the inverse of the constructor, low byte then high byte. Right shift on Int16
            ' is arithmetic and the And &HFF mask keeps each result in 0 to 255, so wMonth = 12
            ' becomes &H0C, &H00 and a field holding -1 becomes &HFF, &HFF.
            returnValue(0) = CType(Me.wYear And &HFF, Byte)
            returnValue(1) = CType((Me.wYear >> 8) And &HFF, Byte)
            returnValue(2) = CType(Me.wMonth And &HFF, Byte)
            returnValue(3) = CType((Me.wMonth >> 8) And &HFF, Byte)
            returnValue(4) = CType(Me.wDayOfWeek And &HFF, Byte)
            returnValue(5) = CType((Me.wDayOfWeek >> 8) And &HFF, Byte)
            returnValue(6) = CType(Me.wDay And &HFF, Byte)
            returnValue(7) = CType((Me.wDay >> 8) And &HFF, Byte)
            returnValue(8) = CType(Me.wHour And &HFF, Byte)
            returnValue(9) = CType((Me.wHour >> 8) And &HFF, Byte)
            returnValue(10) = CType(Me.wMinute And &HFF, Byte)
            returnValue(11) = CType((Me.wMinute >> 8) And &HFF, Byte)
            returnValue(12) = CType(Me.wSecond And &HFF, Byte)
            returnValue(13) = CType((Me.wSecond >> 8) And &HFF, Byte)
            returnValue(14) = CType(Me.wMilliseconds And &HFF, Byte)
            returnValue(15) = CType((Me.wMilliseconds >> 8) And &HFF, Byte)
            Return returnValue
        End Function
    End Structure

    ''' <summary>
    ''' With CharSet.Unicode and ByValTStr the name is marshalled inline as 200 UTF-16 characters;
    ''' the marshaller reserves one of them for the terminator, so at most 199 characters reach
    ''' native code.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Friend Structure BT_NAME
        Dim Length As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=200)> _
        Private nativeName As String
        ''' <summary>
        ''' Only the setter keeps Length in step: it records the managed string's character count,
        ''' and a Nothing value throws NullReferenceException at .Length. A name read back from
        ''' native memory leaves Length as the native side wrote it.
        ''' </summary>
        Public Property Name() As String
            Get
                Return nativeName
            End Get
            Set(ByVal Value As String)
                nativeName = Value
                Length = nativeName.Length
            End Set
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRAILLE_CALIBRATION_DATA
        Dim Size As Integer
        Dim Calibration_160V As Byte
        Dim Calibration_200V As Byte
        Dim DotsPressure As Byte
        Dim Calibrated As Byte
    End Structure

    ''' <summary>
    ''' The struct has no CharSet, so the default ANSI set applies: text occupies 40 one-byte
    ''' characters inline, terminator included, after the 40 inline dots bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRAILLE_DATA
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=40)> _
        Dim dots As Byte()
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=40)> _
        Dim text As String
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRAILLE_DOT_STRENGTH
        Dim Value As Integer
    End Structure

    ' Allows some more control over what data is received by the user-mode program.
    Friend Enum KB_MODES As Integer
        ''' <summary>
        ''' Members take the implicit values 0, 1 and 2 in declared order, so reordering them
        ''' changes their numeric values.
        ''' </summary>
        KM_NORMAL
        KM_FN_KEY
        KM_BRAILLE
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRAILLE_KEYS_DATA
        Dim keyBytes As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRLDISP_MODE_CHAN_DATA
        Dim Channel As BrailleDisplayMode.Channels
        ''' <summary>
        ''' padding1 is private and never read; it only occupies space so the 64-bit extraData
        ''' starts after it.
        ''' </summary>
        Private padding1 As Integer
        Dim extraData As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRLDISP_MODE_DEV_MAP
        Dim UserChannel As BrailleDisplayMode.Channels
        Dim SwapChannels As Integer
        Dim BTAddress As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRLDISP_MODE_SETUP
        Dim UsbHidProtocol As BrailleDisplayMode.Protocol
        Dim SerialProtocol As BrailleDisplayMode.Protocol
        Dim BtHidProtocol As BrailleDisplayMode.Protocol
        Dim Channel As BrailleDisplayMode.Channels
        Dim keys As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRLDISP_MODE_STATUS
        Dim ConnectedChannels As BrailleDisplayMode.Channels
        Dim CurrentChannel As BrailleDisplayMode.Channels
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BRL_EMU_REG_DATA
        Dim channel As BrailleDisplayMode.Channels
    End Structure

    ''' <summary>
    ''' Four single bytes then six inline key bytes, 10 bytes with no gaps.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure HID_KEYS_DATA
        Dim descriptor As Byte
        Dim report_id As Byte
        Dim modifier As Byte
        Dim reserved As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=6)> _
        Dim keys As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
Friend Structure REGISTER_IO_PARAMS
        ''' <summary>
        ''' msg_queue is pointer-sized, so the total size and the offsets of options and data differ
        ''' between 32-bit and 64-bit processes.
        ''' </summary>
        Dim msg_queue As IntPtr
        Dim options As Integer
        Dim data As REGISTRATION_DATA
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BTHINQUIRYRESULT
        Dim ba As Long
        Dim cod As Integer
        Dim clock_offset As Int16
        Dim page_scan_mode As Byte
        Dim page_scan_period_mode As Byte
        Dim page_scan_repetition_mode As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BT_AUTH_REQUEST_EVENT
        Dim bta As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BT_AVDP_STATE_CHANGE_EVENT
        Dim dwSize As Integer
        Dim bta As Long
        Dim dwState As NativeConstants.AVDTP_STATE
    End Structure

    ''' <summary>
    ''' Explicit pads fix the offsets: dwSize 0, hConnection 4, pad1 6, bta 8, ucLinkType 16,
    ''' ucEncryptMode 17, pad2 18, pad3 20, for 24 bytes in all.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BT_CONNECT_EVENT
        Dim dwSize As Integer
        Dim hConnection As Int16
        Private pad1 As Int16
        Dim bta As Long
        Dim ucLinkType As Byte
        Dim ucEncryptMode As Byte
        Private pad2 As Int16
        Private pad3 As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BT_DISCONNECT_EVENT
        Dim dwSize As Integer
        Dim hConnection As Int16
        Dim ucReason As Byte
    End Structure

    ''' <summary>
    ''' Every member starts at offset 0, so the union is as large as its largest member and only the
    ''' member matching the eventID read beside it holds meaningful data. Because members overlap,
    ''' none may gain a reference field such as an array or string; the runtime refuses to load an
    ''' explicit layout where a reference overlaps non-reference data.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Friend Structure BT_EVENT_UNION
        <FieldOffset(0)> Public connectEvent As BT_CONNECT_EVENT
        <FieldOffset(0)> Public disconnectEvent As BT_DISCONNECT_EVENT
        <FieldOffset(0)> Public roleSwitchEvent As BT_ROLE_SWITCH_EVENT
        <FieldOffset(0)> Public modeChangeEvent As BT_MODE_CHANGE_EVENT
        <FieldOffset(0)> Public linkKeyEvent As BT_LINK_KEY_EVENT
        <FieldOffset(0)> Public avdtpStateChangedEvent As BT_AVDP_STATE_CHANGE_EVENT
        <FieldOffset(0)> Public panConnectionsEvent As BT_PAN_CONNECTIONS_EVENT
        <FieldOffset(0)> Public authRequestEvent As BT_AUTH_REQUEST_EVENT
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BT_LINK_KEY_EVENT
        Dim dwSize As Integer
        ''' <summary>
        ''' After dwSize and a 4-byte alignment gap, bta sits at offset 8; the key follows as four
        ''' 32-bit words, 16 bytes in all.
        ''' </summary>
        Dim bta As Long
        Dim link_key0 As Integer
        Dim link_key1 As Integer
        Dim link_key2 As Integer
        Dim link_key3 As Integer
        Dim key_type As Byte
    End Structure

    ''' <summary>
    ''' With no explicit padding, sequential alignment leaves a 2-byte gap after hConnection so bta
    ''' starts at 8, and one gap byte after bMode at 16 puts usInterval at 18.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BT_MODE_CHANGE_EVENT
        Dim dwSize As Integer
        Dim hConnection As Int16
        Dim bta As Long
        Dim bMode As Byte
        Dim usInterval As Int16
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure BT_PAN_CONNECTIONS_EVENT
        Dim dwSize As Integer
        Dim NumConnections As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
Friend Structure SIM_KEYS_DATA
        ''' <summary>
        ''' Places the common EV_HEADER ahead of the 32-bit key value, the same header that HID_CMD
        ''' and HID_KEY_PACKET start with.
        ''' </summary>
        Dim hdr As EV_HEADER
        Dim keyData As BRAILLE_KEYS_DATA
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure USB_MODE_PARAMS
        Dim Mode As USB_MODE
    End Structure

    <Flags()> _
    Friend Enum USB_MODE As Integer
        ACTIVE_SYNC = 1
        HID = 2
        MTP = 4
    End Enum

    Friend Enum IO_OPTIONS As Integer
        IOO_DEFAULT = 0
        IOO_RECEIVE_EVT_ON_FOCUS = 1
        IOO_RECEIVE_EVT_ALWAYS = 2
        IOO_BRAILLE_EMULATION_DRIVER = 4 'Emulation driver only
    End Enum


    ''' <summary>
    ''' No StructLayout attribute, so the VB default sequential layout applies; Value is carried
    ''' inline as exactly 1024 bytes.
    ''' </summary>
    Public Structure EEPROM_DATA
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=1024)> _
        Dim Value As Byte()
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure DEVICE_INFO_PARAMS
        Dim drv_version As Integer
        ''' <summary>
        ''' boot_version is 2 bytes but os_version needs 4-byte alignment, so the marshaller inserts
        ''' 2 gap bytes: drv_version at 0, boot_version at 4, os_version at 8.
        ''' </summary>
        Dim boot_version As UInt16
        Dim os_version As Integer
        Dim os_crc As Integer
        Dim hw_type As Integer
        Dim hw_revision_cm As Integer
        Dim hw_revision_mb As Integer
        Dim pc_type As Integer
        Dim pc_fw_version As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim cpu_id As Byte()
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=16)> _
        Dim boot_sd_cid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim pcb_sn() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim device_sn() As Byte
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim bluetooth_mac() As Byte
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure DEVICE_SERIAL_NUMBER
        Dim Size As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim Value As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure DEV_KEYS
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=9)> _
        Dim Keys As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
   Friend Structure EV_HEADER
        ''' <summary>
        ''' Same field order and types as the EVENT_HEADER class, so either can describe the start
        ''' of a driver event record.
        ''' </summary>
        Dim id As NativeConstants.DRV_EVENT_ID
        Dim time_stamp As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure FILECHANGEINFO
        Dim cbSize As Integer
        Dim wEventId As Integer
        Dim uFlags As Integer
        Dim dwItem1 As Integer
        Dim dwItem2 As Integer
        Dim dwAttributes As Integer
        ''' <summary>
        ''' FILETIME is two Int32 values with 4-byte alignment, so it follows dwAttributes with no
        ''' gap.
        ''' </summary>
        Dim ftModified As FILETIME
        Dim nFileSize As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure FILECHANGENOTIFY
        Dim dwRefCount As Integer
        Dim fci As FILECHANGEINFO
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
Friend Structure FILETIME
        ''' <summary>
        ''' The two halves form one 64-bit count; since lowDateTime is signed, combine them as
        ''' (CLng(highDateTime) &lt;&lt; 32) Or (CLng(lowDateTime) And &amp;HFFFFFFFFL) so a low
        ''' half of &amp;H80000000 or more does not sign-extend.
        ''' </summary>
        Public lowDateTime As Int32
        Public highDateTime As Int32
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
 Friend Structure HID_CMD
        Dim hdr As EV_HEADER
        Dim cmd_id As Integer
    End Structure

    Public Enum HID_CMD_ID As Integer
        ''' <summary>
        ''' Implicit values: STOP_CONNECTION is 0 and START_CONNECTION is 1.
        ''' </summary>
        STOP_CONNECTION
        START_CONNECTION
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
Friend Structure HID_KEY_PACKET
        Dim hdr As EV_HEADER
        Dim keyData As HID_KEY_REPORT
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
Friend Structure HID_KEY_REPORT
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim report As Byte()
    End Structure

    Public Enum HID_MSG_ID As Integer
        ''' <summary>
        ''' Implicit values 0, 1 and 2 in declared order.
        ''' </summary>
        CONNECTING
        CONNECTION_ERROR
        CONNECTION_RETRY
    End Enum


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure KEY_MAP
        Dim keyCat As KeyMapping.KeyCategory
        Dim actualMapLength As Integer
        ''' <summary>
        ''' map is always marshalled as 64 inline Int32 values, 256 bytes, whatever actualMapLength
        ''' holds.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=64)> _
        Dim map As Integer()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure THUMB_KEY_MAP
        Dim map As KeyMapping.ThumbKeyMap
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure PCB_SERIAL_NUMBER
        Dim Size As Integer
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=8)> _
        Dim Value As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
   Friend Structure POWER_PARAMS
        ''' <summary>
        ''' The getter treats any nonzero native value as True; the setter writes only 1 or 0.
        ''' </summary>
        Private nativeValue As Integer
        Public Property Value() As Boolean
            Get
                Return If(nativeValue = 0, False, True)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    nativeValue = 1
                Else
                    nativeValue = 0
                End If
            End Set
        End Property
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure RD_EEP_PARAMS
        ''' <summary>
        ''' Both fields are signed 16-bit, so neither can express an address or count above 32767.
        ''' </summary>
        Dim StartAddress As Int16
        Dim ByteCount As Int16
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure RD_PC_BUFF_PARAMS
        Dim StartAddress As Int16
        Dim ByteCount As Int16
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
      Friend Structure RD_PC_REG_PARAMS
        Dim reg As Byte
        Dim reg_size As Byte
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
 Friend Structure REGISTRATION_DATA
        <FieldOffset(0)> Public BrlEmuData As BRL_EMU_REG_DATA
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure SHCHANGENOTIFYENTRY
        Dim dwEventMask As Integer
        <MarshalAs(UnmanagedType.LPWStr)> _
        Dim pszWatchDir As String
        Dim fRecursive As Integer
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
    Friend Structure SYS_NOTIF_EXTRA_DATA
        <FieldOffset(0)> Public WakeUpSource As Power.WakeUpSource
    End Structure


    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure VOLTAGE_REFERENCE_CALIBRATION_DATA
        Dim Size As Integer
        Dim ADCReference As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure WR_EEP_PARAMS
        Dim StartAddress As Int16
        Dim ByteCount As Int16
        ''' <summary>
        ''' SizeConst 1 makes the marshaller carry exactly one inline byte of Data, so only Data(0)
        ''' is copied into the native block.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=1, ArraySubType:=UnmanagedType.I1)> _
        Dim Data As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure WR_PC_BUFF_PARAMS
        Dim StartAddress As Int16
        Dim ByteCount As Int16
        ''' <summary>
        ''' As in WR_EEP_PARAMS, only the first element of Data is carried inline.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=1, ArraySubType:=UnmanagedType.I1)> _
        Dim Data As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
      Friend Structure WR_PC_REG_PARAMS
        Dim reg As Byte
        Dim reg_size As Byte
        ''' <summary>
        ''' As in WR_EEP_PARAMS, only reg_val(0) is carried inline.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=1, ArraySubType:=UnmanagedType.I1)> _
        Dim reg_val As Byte()
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
     Friend Structure BRLDISP_MODE_EV_INTERNAL_DATA
        <FieldOffset(0)> Public channelData As BRLDISP_MODE_CHAN_DATA
        <FieldOffset(0)> Public customShortcut As Integer       ' not used for now
    End Structure

#Region "Event structures"

    ''' <summary>
    ''' Event records are classes, and under sequential layout any fields inherited from EventData
    ''' are laid out ahead of the fields each class declares.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Class EVENT_HEADER
        Inherits EventData
        Public id As NativeConstants.DRV_EVENT_ID
        Public time_stamp As Integer
    End Class


    <StructLayout(LayoutKind.Sequential)> _
    Friend Class ERROR_EV_DATA
        Inherits EventData
        Public error_code As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class KEYBOARD_EV_DATA
        Inherits EventData
        Public scan_code As Integer 'according to MSDN should be UINT32, but VarioTouch casts to word.
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class BRAILLE_KEYS_EV_DATA
        Inherits EventData
        Public keys_0 As Byte 'first byte of the keys value
        Public keys_1 As Byte 'et cetera.
        Public keys_2 As Byte
        Public keys_3 As Byte
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class SYSTEM_KEYS_EV_DATA
        Inherits EventData
        Public keys As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class MODE_SWITCH_KEY_EV_DATA
        Inherits EventData
        Public Value As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class LOCK_SWITCH_KEY_EV_DATA
        Inherits EventData
        Public Value As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class POWER_KEY_EV_DATA
        Inherits EventData
        Public Value As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class JOYSTICK_EV_DATA
        Inherits EventData
        Public direction As Integer 'one of the SB joystick values (cf. SystemButtons.vb)
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class POT_EV_DATA
        Inherits EventData
        Public value As Integer 'in %
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class AUDIO_EV_DATA
        Inherits EventData
        Public Flags As NativeConstants.AUDIO_DATA_FLAGS
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class SYS_NOTIF_EV_DATA
        Inherits EventData
        Public Notification As NativeConstants.SYSTEM_NOTIFICATION
        Public ExtraData As SYS_NOTIF_EXTRA_DATA
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class POWER_EV_DATA
        Inherits EventData
        Public Flags As Battery.BatteryFlags
        Public SystemAction As Power.SystemAction
        Public SystemActionData As Integer
    End Class

    ''' <summary>
    ''' bta needs 8-byte alignment, so it sits at offset 8 after dwSize and role follows at 16.
    ''' Master tests bit 0 alone: role 1 or 3 gives True, 0 or 2 gives False.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
        Friend Structure BT_ROLE_SWITCH_EVENT
        Dim dwSize As Integer
        Dim bta As Long
        Private role As Integer
        Public ReadOnly Property Master As Boolean
            Get
                Return (role And 1) = 1
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' A reader checks eventID to choose which btEvent member to read; the private padding between
    ''' them is never read and only shifts where the union starts.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Class BT_EV_DATA
        Inherits EventData
        Public eventID As NativeConstants.BT_EVENT_ID
        Private padding As Integer
        Public btEvent As BT_EVENT_UNION
    End Class

    ''' <summary>
    ''' Same shape as BT_EV_DATA: eventID names which internalData member is valid, and padding1
    ''' only occupies space before it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Class BRLDISP_MODE_EV_DATA
        Inherits EventData
        Public eventID As NativeConstants.BRLDISP_MODE_EVID
        Private padding1 As Integer
        Public internalData As BRLDISP_MODE_EV_INTERNAL_DATA
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class DEVICE_EMULATION_EV_DATA
        Inherits EventData
        Public emuMode As BrailleDisplayMode.DeviceEmulationMode
    End Class

    <StructLayout(LayoutKind.Sequential)> _
    Friend Class INPUT_CHANGED_EV_DATA
        Inherits EventData
        Public pressedKeyCount As Integer
    End Class

    <StructLayout(LayoutKind.Sequential)> _
        Friend Class HID_MSG_DATA
        Inherits EventData
        Public messageID As Integer
    End Class
#End Region

End Class
