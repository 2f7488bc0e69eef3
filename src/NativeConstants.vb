' Collects the numeric values the program passes to native code or compares with native results:
' the driver's I/O control codes, the event and state identifiers it reports, Windows message,
' access, wait and message-queue constants, and codec register addresses. The class holds only
' constants and nested enums, so nothing here runs. A value matters only where it is passed or
' compared, and changing one changes the meaning of every call that uses it. Some groups are bit
' flags, combined with Or and tested with And. Others are plain values that are compared for
' equality and must never be combined.
Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.VisualBasic


''' <summary>
''' CLSCompliant(False) is needed because the class exposes unsigned members, namely the UInt32
''' access constants and the UInt16-based ROLE enum. The suppressed CA1052 rule would otherwise flag
''' this class, which holds only shared members, as one that should be sealed.
''' </summary>
<System.CLSCompliant(False), SuppressMessage("Microsoft.Design", "CA1052:StaticHolderTypesShouldBeSealed")> _
Public Class NativeConstants

    ''' <summary>
    ''' Identifiers run without gaps from 0 to 19, so a received value can be range-checked against
    ''' EVID_UNDEFINED and EVID_BT_HID_SIM_MSG. A value outside that range has no name, and ToString
    ''' returns the bare number.
    ''' </summary>
    Public Enum DRV_EVENT_ID
        EVID_UNDEFINED = 0
        EVID_ERROR = 1
        EVID_KEYBOARD = 2
        EVID_BRAILLE_KEYS = 3
        EVID_SYSTEM_KEYS = 4
        EVID_JOYSTICK = 5
        EVID_AUDIO = 6
        EVID_POWER = 7
        EVID_BT = 8
        EVID_BRL_EMU = 9
        EVID_POWER_KEY = 10
        EVID_LOCK_SWITCH_KEY = 11
        EVID_MODE_SWITCH_KEY = 12
        EVID_DEV_EMU = 13
        EVID_BRLMON = 14
        EVID_SYSTEM_NOTIFICATION = 15
        EVID_INPUT_CHANGED = 16
        EVID_BT_HID_SIM_KEY = 17
        EVID_BT_HID_SIM_CMD = 18
        EVID_BT_HID_SIM_MSG = 19
    End Enum

    Public Const ERROR_SERVICE_NOT_ACTIVE As Integer = 1062

    Friend Const EVENT_MESSAGE_SIZE As Integer = 148

#Region "BPD driver"
    ' ================================
    ' Common
    ' ================================
    Friend Const IOCTL_BPD_GET_DEVICE_INFO As Integer = 1
    Friend Const IOCTL_BPD_REGISTER_IO As Integer = 2
    Friend Const IOCTL_BPD_UNREGISTER_IO As Integer = 3
    ''' <summary>
    ''' Most settings come as a get/set pair with the setter one above the getter. For example,
    ''' GET_KBD_MODE is 4 and SET_KBD_MODE is 5.
    ''' </summary>
    Friend Const IOCTL_BPD_GET_KBD_MODE As Integer = 4
    Friend Const IOCTL_BPD_SET_KBD_MODE As Integer = 5
    Friend Const IOCTL_BPD_GET_K2B_TABLE As Integer = 6
    Friend Const IOCTL_BPD_SET_K2B_TABLE As Integer = 7
    Friend Const IOCTL_BPD_GET_DEV_KEYS As Integer = 8
    Friend Const IOCTL_BPD_GET_SCQ_MODE As Integer = 9
    Friend Const IOCTL_BPD_SET_SCQ_MODE As Integer = 10
    Friend Const SCQM_DISABLE_ALL As Integer = 0
    Friend Const SCQM_ENABLE_ALL As Integer = 1
    Friend Const IOCTL_BPD_GET_SC_NOTIFICATION As Integer = 11
    Friend Const IOCTL_BPD_SET_SC_NOTIFICATION As Integer = 12
    Friend Const IOCTL_BPD_GET_SC_ROUTING As Integer = 13
    Friend Const IOCTL_BPD_SET_SC_ROUTING As Integer = 14
    ''' <summary>
    ''' The two routing values are distinct bits, so Or-ing them gives 3 without losing either.
    ''' </summary>
    Friend Const SCR_KBD_DRV As Integer = 1
    Friend Const SCR_HID As Integer = 2
    ''' <summary>
    ''' Release is zero, so it cannot be tested with And. An event is a release when the
    ''' KFL_KEY_PRESS bit is clear; for example, &amp;H80 And KFL_KEY_PRESS gives 0, an extended-key
    ''' release.
    ''' </summary>
    Friend Const KFL_KEY_RELEASE As Integer = &H0
    Friend Const KFL_KEY_PRESS As Integer = &H1
    ''' <summary>
    ''' The extended-key bit is independent of the press bit, so &amp;H81 is an extended key press
    ''' and &amp;H80 an extended key release.
    ''' </summary>
    Friend Const KFL_EXTENDED_KEY As Integer = &H80

    ' Paneled volume
    ' --------------
    Friend Const P2V_GLOBAL_VOLUME As Integer = 1
    Friend Const P2V_RADIO_VOLUME As Integer = 2
    ''' <summary>
    ''' P2V_ALL_VOLUME is 1 Or 2 = 3, so a test with And against either single flag also matches the
    ''' combined value.
    ''' </summary>
    Friend Const P2V_ALL_VOLUME As Integer = 3

    ' Key remap
    ' ---------
    Friend Const IOCTL_BPD_GET_KEY_MAP As Integer = 16
    Friend Const IOCTL_BPD_SET_KEY_MAP As Integer = 17
    Friend Const MAX_KEY_MAP_LENGTH As Integer = 64

    ' Thumb keys remap
    ' ----------------
    Friend Const IOCTL_BPD_GET_THUMB_KEY_MAP As Integer = 18
    Friend Const IOCTL_BPD_SET_THUMB_KEY_MAP As Integer = 19

    ' Low level I/O interface
    ' -----------------------
    Friend Const IOCTL_BPD_I2C_READ_PC_REGISTER As Integer = 769
    ''' <summary>
    ''' Low-level codes form their own block from 769 to 799. Most pair a read or get code with the
    ''' next number as write or set. EEPROM_GET_CURRENT_VERSION at 788 and READ_EEPROM at 799 have
    ''' no partner.
    ''' </summary>
    Friend Const IOCTL_BPD_I2C_WRITE_PC_REGISTER As Integer = 770
    Friend Const IOCTL_BPD_I2C_READ_PC_BUFFER As Integer = 771
    Friend Const IOCTL_BPD_I2C_WRITE_PC_BUFFER As Integer = 772
    Friend Const IOCTL_BPD_I2C_READ_EEPROM As Integer = 785
    Friend Const IOCTL_BPD_I2C_WRITE_EEPROM As Integer = 786
    Friend Const IOCTL_BPD_EEPROM_GET_CURRENT_VERSION As Integer = 788
    Friend Const IOCTL_BPD_GET_DEVICE_SERIAL_NUMBER As Integer = 789
    Friend Const IOCTL_BPD_SET_DEVICE_SERIAL_NUMBER As Integer = 790
    Friend Const IOCTL_BPD_GET_PCB_SERIAL_NUMBER As Integer = 791
    Friend Const IOCTL_BPD_SET_PCB_SERIAL_NUMBER As Integer = 792
    Friend Const IOCTL_BPD_GET_BRAILLE_CALIBRATION_DATA As Integer = 793
    Friend Const IOCTL_BPD_SET_BRAILLE_CALIBRATION_DATA As Integer = 794
    Friend Const IOCTL_BPD_GET_BATTERY_CALIBRATION_DATA As Integer = 795
    Friend Const IOCTL_BPD_SET_BATTERY_CALIBRATION_DATA As Integer = 796
    Friend Const IOCTL_BPD_GET_VOLTAGE_CALIBRATION_DATA As Integer = 797
    Friend Const IOCTL_BPD_SET_VOLTAGE_CALIBRATION_DATA As Integer = 798
    Friend Const IOCTL_BPD_READ_EEPROM As Integer = 799

    ' ================================
    ' Braille display
    ' ================================

    ' Braille display power
    ' ---------------------
    Friend Const IOCTL_BPD_BRAILLE_GET_POWER As Integer = 1025
    Friend Const IOCTL_BPD_BRAILLE_SET_POWER As Integer = 1026

    ' Braille I/O
    ' -----------
    Friend Const IOCTL_BPD_BRAILLE_GET_DOT_PRESSURE As Integer = 1034
    Friend Const IOCTL_BPD_BRAILLE_SET_DOT_PRESSURE As Integer = 1035
    ''' <summary>
    ''' Synchronous and asynchronous output use separate codes, 1040 and 1056, rather than a flag on
    ''' one code, so the choice is made by which constant is passed.
    ''' </summary>
    Friend Const IOCTL_BPD_BRAILLE_OUTPUT As Integer = 1040
    Friend Const IOCTL_BPD_BRAILLE_OUTPUT_ASYNC As Integer = 1056


    ' ================================
    ' Audio
    ' ================================

    ' Audio data
    ' ----------
    <System.FlagsAttribute()> _
    Public Enum AUDIO_DATA_FLAGS
        ''' <summary>
        ''' Bits combine. A status of &amp;H5 means amplifier and headphone on, speaker off and no
        ''' headphone inserted, so test each state with And rather than equality.
        ''' </summary>
        AMPLIFIER_ON = &H1
        SPEAKER_ON = &H2
        HEADPHONE_ON = &H4
        HEADPHONE_INSERTED = &H8
    End Enum

    ' Audio mute control
    ' ------------------
    Friend Const IOCTL_BPD_AUDIO_TOGGLE_MUTE As Integer = 1546


    ' ================================
    ' Power
    ' ================================

    ' Power data
    ' ----------
    ' Device power state
    Public Enum CEDEVICE_POWER_STATE
        ''' <summary>
        ''' Members without values continue from FULL_ON = 0, giving LOW_POWER 1, STANDBY 2, SLEEP
        ''' 3, OFF 4 and PwrDeviceMaximum 5. Inserting a member would renumber every member after
        ''' it.
        ''' </summary>
        UNSPECIFIED = -1
        FULL_ON = 0
        LOW_POWER
        STANDBY
        SLEEP
        OFF
        PwrDeviceMaximum
    End Enum
    ' Pocket pc power state
    Public Enum PM_POWER_STATE
        ''' <summary>
        ''' Each state is a single bit from &amp;H10000 upward, with &amp;H4000000 and &amp;H8000000
        ''' unused. States can therefore be Or-ed and tested with And even though the enum lacks the
        ''' Flags attribute. ToString of a combined value prints a number rather than names.
        ''' </summary>
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000
        POWER_STATE_RESET = &H800000
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_BACKLIGHTON = &H2000000
        POWER_STATE_PASSWORD = &H10000000
    End Enum

    ' USB Host power control
    ' ----------------------
    Friend Const IOCTL_BPD_USB_HOST_GET_POWER As Integer = 1548
    Friend Const IOCTL_BPD_USB_HOST_SET_POWER As Integer = 1549

    ' Battery testing
    ' ---------------------------
    Friend Const IOCTL_BPD_BATTERY_SET_DISCHARGE As Integer = 1551


    Friend Const IOCTL_BPD_MOTOR_VIBRATE_GET_POWER As Integer = 1790
    Friend Const IOCTL_BPD_MOTOR_VIBRATE_SET_POWER As Integer = 1791

    Friend Const IOCTL_BPD_GET_MODE_SWITCH_KEY_STATUS As Integer = 2016
    Friend Const IOCTL_BPD_GET_LOCK_SWITCH_KEY_STATUS As Integer = 2017


    Friend Const IOCTL_BPD_GET_BATTERY_PARAMS As Integer = 2049

    Friend Const IOCTL_BPD_BATTERY_GET_EMPTY_VOLTAGE As Integer = 2050
    Friend Const IOCTL_BPD_BATTERY_SET_EMPTY_VOLTAGE As Integer = 2051
    Friend Const IOCTL_BPD_BATTERY_GET_SUSPEND_VOLTAGE As Integer = 2052
    Friend Const IOCTL_BPD_BATTERY_SET_SUSPEND_VOLTAGE As Integer = 2053
    Friend Const IOCTL_BPD_BATTERY_GET_CALIBRATION_PARAMS As Integer = 2054
    Friend Const IOCTL_BPD_BATTERY_TOGGLE_CALIBRATION As Integer = 2055
    Friend Const IOCTL_BPD_BATTERY_TOGGLE_LEARNING As Integer = 2056


    ' ================================
    ' Braille display emulation
    ' ================================

    ' Mode
    ' ----
    Friend Const IOCTL_BPD_BRLDISP_MODE_START As Integer = 2305
    ''' <summary>
    ''' Emulation mode codes run from 2305 to 2310. The Bluetooth HID codes further down continue at
    ''' 2311, 2313 and 2314, leaving 2312 unused.
    ''' </summary>
    Friend Const IOCTL_BPD_BRLDISP_MODE_STOP As Integer = 2306
    Friend Const IOCTL_BPD_BRLDISP_MODE_GET_STATUS As Integer = 2307
    Friend Const IOCTL_BPD_BRLDISP_MODE_CON_CHANGED As Integer = 2308
    Friend Const IOCTL_BPD_BRLDISP_MODE_GET_DEV_MAP As Integer = 2309
    Friend Const IOCTL_BPD_BRLDISP_MODE_SET_DEV_MAP As Integer = 2310

    ''' <summary>
    ''' Halt, shutdown, restart and suspend codes run consecutively from 4095 to 4100, and the
    ''' device emulation codes continue from 4101 to 4107.
    ''' </summary>
    Friend Const IOCTL_BPD_GET_HALT_COUNTER As Integer = 4095
    Friend Const IOCTL_BPD_SET_HALT_COUNTER As Integer = 4096
    Friend Const IOCTL_BPD_SHUT_DOWN As Integer = 4097
    Friend Const IOCTL_BPD_RESTART As Integer = 4098
    Friend Const IOCTL_BPD_RESTART_IN_RECOVERY_MODE As Integer = 4099
    Friend Const IOCTL_BPD_SUSPEND As Integer = 4100

    ' ================================
    ' Bluetooth
    ' ================================

    ' HID
    ' ---

    Friend Const IOCTL_BPD_BT_HID_KEY_SIM As Integer = 2311
    Friend Const IOCTL_BPD_BT_HID_SIM_COMMAND As Integer = 2313
    Friend Const IOCTL_BPD_BT_HID_SIM_MESSAGE As Integer = 2314

    ' ================================
    ' Device emulation
    ' ================================
    Friend Const IOCTL_BPD_SIMULATE_EVENT As Integer = 4101
    Friend Const IOCTL_BPD_BLUETOOTH_GET_NAME As Integer = 4102
    Friend Const IOCTL_BPD_BLUETOOTH_SET_NAME As Integer = 4103
    Friend Const IOCTL_BPD_BLUETOOTH_GET_POWER As Integer = 4104
    Friend Const IOCTL_BPD_BLUETOOTH_SET_POWER As Integer = 4105

    ' Device emulation
    ' ---------------- 
    Friend Const IOCTL_BPD_DEVICE_EMULATION_GET As Integer = 4106
    Friend Const IOCTL_BPD_DEVICE_EMULATION_SET As Integer = 4107

    ' ================================
    ' Advanced config
    ' ================================
    Friend Const IOCTL_BPD_GET_CPLD_DEBOUNCE_TIME As Integer = 4113
    ''' <summary>
    ''' This pair at 4113 and 4114 leaves 4108 to 4112 unassigned.
    ''' </summary>
    Friend Const IOCTL_BPD_SET_CPLD_DEBOUNCE_TIME As Integer = 4114

#End Region


    ''' <summary>
    ''' In the Windows device-change broadcast, the DBT event values travel with this message and
    ''' the DBT_DEVTYP values name the kind of device in the header.
    ''' </summary>
    Public Const WM_DEVICECHANGE As Integer = &H219
    ''' <summary>
    ''' An unsuffixed hex literal is an Integer in VB, so &amp;H8000 is 32768, not a negative 16-bit
    ''' value. It equals WM_APP below, so a check must know whether it holds a message number or an
    ''' event value.
    ''' </summary>
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Public Const DBT_DEVTYP_OEM As Integer = (0)
    Public Const DBT_DEVTYP_DEVNODE As Integer = (1)
    Public Const DBT_DEVTYP_VOLUME As Integer = (2)
    Public Const DBT_DEVTYP_PORT As Integer = (3)
    Public Const DBT_DEVTYP_NET As Integer = (4)
    Public Const DBT_DEVTYP_DEVICEINTERFACE As Integer = (5)
    Public Const DBT_DEVTYP_HANDLE As Integer = (6)

    Friend Const WM_APP As Integer = &H8000
    ''' <summary>
    ''' Evaluates to &amp;H8000 + &amp;H101 = &amp;H8101, a number in the application message range.
    ''' Changing WM_APP moves this value with it.
    ''' </summary>
    Friend Const WM_FILECHANGEINFO As Integer = (WM_APP + &H101)
    ''' <summary>
    ''' The two change events are separate bits, &amp;H4 and &amp;H8, so both can be tested in one
    ''' mask.
    ''' </summary>
    Friend Const SHCNE_DELETE As Integer = &H4
    Friend Const SHCNE_MKDIR As Integer = &H8

    Public Const ERROR_SUCCESS As Integer = 0

    ''' <summary>
    ''' These occupy separate bits, &amp;H1, &amp;H1000 and &amp;H2000, so they can be Or-ed into
    ''' one flags argument.
    ''' </summary>
    Public Const POWER_NAME As Integer = &H1
    Public Const POWER_FORCE As Integer = &H1000
    Public Const POWER_DUMPDW As Integer = &H2000


    Public Const SYNCHRONIZE As UInt32 = &H100000UI
    Public Const STANDARD_RIGHTS_REQUIRED As UInt32 = &HF0000UI
    ''' <summary>
    ''' Evaluates at compile time to &amp;HF0000 Or &amp;H100000 Or &amp;H3 = &amp;H1F0003. The UI
    ''' suffixes keep every operand UInt32, so the Or stays unsigned.
    ''' </summary>
    Public Const EVENT_ALL_ACCESS As UInt32 = (STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &H3UI)

    ''' <summary>
    ''' The codec codes share the base &amp;H1D0000 and differ by one bit each, &amp;H10 through
    ''' &amp;H100, so no two codes overlap.
    ''' </summary>
    Public Const IOCTL_PTO_CODEC_LOCK As Int32 = &H1D0010
    Public Const IOCTL_PTO_CODEC_UNLOCK As Int32 = &H1D0020
    Public Const IOCTL_PTO_CODEC_READ_REG As Int32 = &H1D0040
    Public Const IOCTL_PTO_CODEC_WRITE_REG As Int32 = &H1D0080
    Public Const IOCTL_PTO_CODEC_MODIFY_REG As Int32 = &H1D0100

    '' SGTL5000 Register definitions
    '' Chip Control and I2S Register Address Map
    Public Const SGTL5000_CHIP_ID_ADDR As Int16 = &H0
    ''' <summary>
    ''' Register addresses are even and step by 2. The chip block spans &amp;H0 to &amp;H3C and the
    ''' processing block starts at &amp;H100. The largest, &amp;H13A, fits easily in Int16.
    ''' </summary>
    Public Const SGTL5000_CHIP_DIG_POWER_ADDR As Int16 = &H2
    Public Const SGTL5000_CHIP_CLK_CTRL_ADDR As Int16 = &H4
    Public Const SGTL5000_CHIP_I2S_CTRL_ADDR As Int16 = &H6
    Public Const SGTL5000_CHIP_SSS_CTRL_ADDR As Int16 = &HA
    'Reserved as &HC
    Public Const SGTL5000_CHIP_ADCDAC_CTRL_ADDR As Int16 = &HE
    Public Const SGTL5000_CHIP_DAC_VOL_ADDR As Int16 = &H10
    'Reserved as &H12
    Public Const SGTL5000_CHIP_PAD_STRENGTH_ADDR As Int16 = &H14
    'Reserved as &H16
    'Reserved as &H18
    'Reserved as &H1A
    'Reserved as &H1C
    Public Const SGTL5000_CHIP_ANA_ADC_CTRL_ADDR As Int16 = &H20
    Public Const SGTL5000_CHIP_ANA_HP_CTRL_ADDR As Int16 = &H22
    Public Const SGTL5000_CHIP_ANA_CTRL_ADDR As Int16 = &H24
    Public Const SGTL5000_CHIP_LINREG_CTRL_ADDR As Int16 = &H26
    Public Const SGTL5000_CHIP_REF_CTRL_ADDR As Int16 = &H28
    Public Const SGTL5000_CHIP_MIC_CTRL_ADDR As Int16 = &H2A
    Public Const SGTL5000_CHIP_LINE_OUT_CTRL_ADDR As Int16 = &H2C
    Public Const SGTL5000_CHIP_LINE_OUT_VOL_ADDR As Int16 = &H2E
    Public Const SGTL5000_CHIP_ANA_POWER_ADDR As Int16 = &H30
    Public Const SGTL5000_CHIP_PLL_CTRL_ADDR As Int16 = &H32
    Public Const SGTL5000_CHIP_CLK_TOP_CTRL_ADDR As Int16 = &H34
    Public Const SGTL5000_CHIP_ANA_STATUS_ADDR As Int16 = &H36
    'Reserved as &H38
    Public Const SGTL5000_CHIP_SHORT_CTRL_ADDR As Int16 = &H3C
    'Reserved as &H3E
    '' DAP Control and Configuration Register Address Map
    Public Const SGTL5000_DAP_CONTROL_ADDR As Int16 = &H100
    ''' <summary>
    ''' Coefficient registers come in MSB/LSB pairs at consecutive even addresses. B0 is at
    ''' &amp;H10E/&amp;H110, while B1, B2, A1 and A2 run from &amp;H12C to &amp;H13A.
    ''' </summary>
    Public Const SGTL5000_DAP_PEQ_ADDR As Int16 = &H102
    Public Const SGTL5000_DAP_BASS_ENHANCE_ADDR As Int16 = &H104
    Public Const SGTL5000_DAP_BASS_ENHANCE_CTRL_ADDR As Int16 = &H106
    Public Const SGTL5000_DAP_AUDIO_EQ_ADDR As Int16 = &H108
    Public Const SGTL5000_DAP_SGTL_SURROUND_ADDR As Int16 = &H10A
    Public Const SGTL5000_DAP_FILTER_COEF_ACCESS_ADDR As Int16 = &H10C
    Public Const SGTL5000_DAP_COEF_WR_B0_MSB_ADDR As Int16 = &H10E
    Public Const SGTL5000_DAP_COEF_WR_B0_LSB_ADDR As Int16 = &H110
    'Reserved as &H112
    'Reserved as &H114
    Public Const SGTL5000_DAP_AUDIO_EQ_BASS_BAND0_ADDR As Int16 = &H116
    Public Const SGTL5000_DAP_AUDIO_EQ_BAND1_ADDR As Int16 = &H118
    Public Const SGTL5000_DAP_AUDIO_EQ_BAND2_ADDR As Int16 = &H11A
    Public Const SGTL5000_DAP_AUDIO_EQ_BAND3_ADDR As Int16 = &H11C
    Public Const SGTL5000_DAP_AUDIO_EQ_TREBLE_BAND4_ADDR As Int16 = &H11E
    Public Const SGTL5000_DAP_MAIN_CHAN_ADDR As Int16 = &H120
    Public Const SGTL5000_DAP_MIX_CHAN_ADDR As Int16 = &H122
    Public Const SGTL5000_DAP_AVC_CTRL_ADDR As Int16 = &H124
    Public Const SGTL5000_DAP_AVC_THRESHOLD_ADDR As Int16 = &H126
    Public Const SGTL5000_DAP_AVC_ATTACK_ADDR As Int16 = &H128
    Public Const SGTL5000_DAP_AVC_DECAY_ADDR As Int16 = &H12A
    Public Const SGTL5000_DAP_COEF_WR_B1_MSB_ADDR As Int16 = &H12C
    Public Const SGTL5000_DAP_COEF_WR_B1_LSB_ADDR As Int16 = &H12E
    Public Const SGTL5000_DAP_COEF_WR_B2_MSB_ADDR As Int16 = &H130
    Public Const SGTL5000_DAP_COEF_WR_B2_LSB_ADDR As Int16 = &H132
    Public Const SGTL5000_DAP_COEF_WR_A1_MSB_ADDR As Int16 = &H134
    Public Const SGTL5000_DAP_COEF_WR_A1_LSB_ADDR As Int16 = &H136
    Public Const SGTL5000_DAP_COEF_WR_A2_MSB_ADDR As Int16 = &H138
    Public Const SGTL5000_DAP_COEF_WR_A2_LSB_ADDR As Int16 = &H13A

    'DIO access flags
    Public Const GENERIC_EXECUTE As Integer = &H20000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    ''' <summary>
    ''' &amp;H80000000 exceeds the positive Integer range, so VB types it as -2147483648. Or-ing it
    ''' with GENERIC_WRITE gives &amp;HC0000000, also negative, which still carries the intended
    ''' 32-bit mask.
    ''' </summary>
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_ALL As Integer = &H10000000
    ''' <summary>
    ''' The share modes are separate bits, so FILE_SHARE_READ Or FILE_SHARE_WRITE = &amp;H3.
    ''' </summary>
    Public Const FILE_SHARE_DELETE As Integer = &H4
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Public Const FILE_SHARE_READ As Integer = &H1
    ''' <summary>
    ''' These creation dispositions are plain values, not bits, so pass one alone. Or-ing 3 and 4
    ''' gives 7, a different value.
    ''' </summary>
    Public Const OPEN_EXISTING As Integer = 3
    Public Const OPEN_ALWAYS As Integer = 4

    ' Synchronization
    Public Const INFINITE As Int32 = -1&
    ''' <summary>
    ''' A wait on several handles returns WAIT_OBJECT_0 plus the signalled handle's index, so 2
    ''' means the third handle. WAIT_ABANDONED_0 counts the same way from 128.
    ''' </summary>
    Public Const WAIT_OBJECT_0 As Int32 = 0
    Public Const WAIT_ABANDONED As Int32 = 128
    Public Const WAIT_ABANDONED_0 As Int32 = 128
    Public Const WAIT_TIMEOUT As Int32 = 258
    ''' <summary>
    ''' Shares -1 with INFINITE. The &amp; suffix makes a Long literal that is narrowed to Int32,
    ''' which works because -1 fits. A comparison with either constant matches both, so context (a
    ''' timeout argument or a wait result) decides which one is meant.
    ''' </summary>
    Public Const WAIT_FAILED As Int32 = -1&

    Public Const EVENT_SET As Int32 = 3

    ' Message Queue flags
    Public Const MSGQUEUE_NOPRECOMMIT As Int32 = 1
    ''' <summary>
    ''' Queue creation flags are bits 1 and 2, so they combine to 3.
    ''' </summary>
    Public Const MSGQUEUE_ALLOW_BROKEN As Int32 = 2

    ''' <summary>
    ''' Has the same value 1 as MSGQUEUE_NOPRECOMMIT but belongs to per-message flags, so the two
    ''' are told apart only by where they are passed.
    ''' </summary>
    Public Const MSGQUEUE_MSGALERT As Int32 = 1

#Region "DRVLIB"

    ' Drvlib module
    Public Enum ROLE As UInt16
        ''' <summary>
        ''' The UInt16 base type makes each member two bytes wide wherever it is laid out in a
        ''' native structure.
        ''' </summary>
        Master = 0
        Slave = 1
    End Enum

    Public Enum AVDTP_STATE
        AVDTP_STATE_DISCONNECTED = &H0
        AVDTP_STATE_SUSPENDED = &H1
        AVDTP_STATE_STRAMING = &H2
    End Enum

    ''' <summary>
    ''' Members take 0 through 5 in declaration order, so reordering them changes what each number
    ''' means.
    ''' </summary>
    Public Enum BRLDISP_MODE_EVID
        BRLDISP_MODE_STARTED
        BRLDISP_MODE_STOPPED
        BRLDISP_MODE_CH_CONNECTED
        BRLDISP_MODE_CH_DISCONNECTED
        BRLDISP_MODE_CH_CHANGED
        BRLDISP_MODE_CUSTOM_SHORTCUT
    End Enum

    ' Bluetooth event
    Public Enum BT_EVENT_ID
        ''' <summary>
        ''' Identifiers are grouped by hundreds: connection events 100 to 105, keys in the 200s,
        ''' local settings in the 300s, stack state in the 400s, then 500, 600, service events 900
        ''' to 903, and 999.
        ''' </summary>
        BTE_CONNECTION = 100
        BTE_DISCONNECTION = 101
        BTE_ROLE_SWITCH = 102
        BTE_MODE_CHANGE = 103
        BTE_PAGE_TIMEOUT = 104
        BTE_CONNECTION_AUTH_FAILURE = 105

        BTE_KEY_NOTIFY = 200
        BTE_KEY_REVOKED = 201

        BTE_LOCAL_NAME = 300
        BTE_COD = 301

        BTE_STACK_UP = 400
        BTE_STACK_DOWN = 401
        BTE_AVDTP_STATE = 500
        BTE_PAN_CONNECTIONS = 600

        BTE_SERVICE_CONNECTION_REQUEST = 900
        BTE_SERVICE_DISCONNECTION_REQUEST = 901
        BTE_SERVICE_CONNECTION_EVENT = 902
        BTE_SERVICE_DISCONNECTION_EVENT = 903

        BTE_AUTHENTICATION_REQUEST = 999

    End Enum

    ' System notification event
    Public Enum SYSTEM_NOTIFICATION

        NOTIFICATION_EVENT_NONE
        NOTIFICATION_EVENT_TIME_CHANGE
        NOTIFICATION_EVENT_SYNC_END
        NOTIFICATION_EVENT_ON_AC_POWER
        NOTIFICATION_EVENT_OFF_AC_POWER
        NOTIFICATION_EVENT_NET_CONNECT
        NOTIFICATION_EVENT_NET_DISCONNECT
        NOTIFICATION_EVENT_DEVICE_CHANGE
        NOTIFICATION_EVENT_IR_DISCOVERED
        NOTIFICATION_EVENT_RS232_DETECTED
        NOTIFICATION_EVENT_RESTORE_END
        NOTIFICATION_EVENT_WAKEUP
        NOTIFICATION_EVENT_TZ_CHANGE
        NOTIFICATION_EVENT_MACHINE_NAME_CHANGE
        NOTIFICATION_EVENT_RNDIS_FN_DETECTED
        NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE
        ''' <summary>
        ''' An alias of the last member. It has value 15 counting from NOTIFICATION_EVENT_NONE = 0,
        ''' so it works as an inclusive upper bound. A member appended after it would not be
        ''' covered.
        ''' </summary>
        NOTIFICATION_EVENT_LAST = NOTIFICATION_EVENT_INTERNET_PROXY_CHANGE

    End Enum

    Public Enum WZC_NOTIFICATION
        WZC_STARTED = -1
        WZC_ASSOCIATING = 1
        WZC_FAILED_ASSOCIATION = 2
        WZC_SUCCESSFUL_ASSOCIATION = 3
        WZC_CLOSE_EAPOL_SESSION = 4
        WZC_AUTHENTICATING = 5
        WZC_AUTHENTICATED = 6
        WZC_CANCEL_AUTH = 7
        WZC_FAILED_AUTH_NO_RETRY = 8
        WZC_FAILED_AUTH_WILL_RETRY = 9
        WZC_PREFERED_LIST_EXHAUSTED = 10
        WZC_REAUTHENTICATING = 11
        WZC_VISIBLE_NETWORK = 12
        ''' <summary>
        ''' Shares the value 3 with WZC_SUCCESSFUL_ASSOCIATION, so a 3 cannot tell them apart and
        ''' ToString may return either name.
        ''' </summary>
        WZC_ASSOCIATED_NO_8021X = WZC_SUCCESSFUL_ASSOCIATION
        WZC_ASSOCIATED_REQUIRES_8021X = 13
        WZC_CONFIGURED = 14
    End Enum

    <System.FlagsAttribute()> _
    Public Enum SoundFlags
        ''' <summary>
        ''' Resource is &amp;H40004, which contains the Memory bit &amp;H4, so an And test for
        ''' Memory also succeeds on Resource. Identify Resource by comparing the whole &amp;H40004
        ''' mask.
        ''' </summary>
        [Alias] = &H10000
        FileName = &H20000              'name is a file name
        Resource = &H40004              'name is a resource name or ordinal
        ''' <summary>
        ''' Sync is zero, meaning the absence of Async rather than a bit of its own. Enum.HasFlag
        ''' returns True for it on every value.
        ''' </summary>
        [Sync] = &H0                  'play synchronously (default)
        Async = &H1             'play asynchronously
        NoDefault = &H2                 'silence (!default) if sound not found
        Memory = &H4                   'pszSound points to a memory file
        [Loop] = &H8    'loop the sound until next sndPlaySound
        NoStop = &H10                 'don't stop any currently playing sound
        NoWait = &H2000  'don't wait if the driver is busy
    End Enum


    <System.FlagsAttribute()> _
    Public Enum NDISUIO_NOTIFICATIONS
        ''' <summary>
        ''' Each notification is its own bit from &amp;H1 to &amp;H400, so one mask can carry
        ''' several events and each must be checked with And.
        ''' </summary>
        NDISUIO_NOTIFICATION_RESET_START = &H1
        NDISUIO_NOTIFICATION_RESET_END = &H2
        NDISUIO_NOTIFICATION_MEDIA_CONNECT = &H4
        NDISUIO_NOTIFICATION_MEDIA_DISCONNECT = &H8
        NDISUIO_NOTIFICATION_BIND = &H10
        NDISUIO_NOTIFICATION_UNBIND = &H20
        NDISUIO_NOTIFICATION_MEDIA_SPECIFIC_NOTIFICATION = &H40
        NDISUIO_NOTIFICATION_WW_ASYNC_RESPONSE = &H80
        NDISUIO_NOTIFICATION_WW_INDICATION = &H100
        NDISUIO_NOTIFICATION_DEVICE_POWER_UP = &H200
        NDISUIO_NOTIFICATION_DEVICE_POWER_DOWN = &H400
    End Enum

    Public Enum NDIS_DEVICE
        ''' <summary>
        ''' UNKNOWN is 0, which is also the default of an NDIS_DEVICE variable that was never
        ''' assigned.
        ''' </summary>
        UNKNOWN
        SDIO86881
    End Enum

#End Region

End Class
