''' <summary>
''' Reads the driver's device record once, when the class is first used, and serves every property
''' from that cached snapshot. Version numbers arrive as integers holding one component per byte,
''' which the getters split with shifts and masks and join into dotted strings. The two serial
''' number setters write to the driver first and then replace the cached field, so later reads
''' match.
''' </summary>
Public Class DeviceInfo
	Private Shared info As NativeStructures.DEVICE_INFO_PARAMS = DriverAPI.DeviceInfo

	''' <summary>
	''' Defines supported device types
	''' </summary>
	Public Enum ProntoDeviceTypes As Integer
		UNKNOWN = 0
		BOOTLOADER = 1
		VARIOULTRA20 = 2
		VARIOULTRA32 = 3
		VARIOULTRA40 = 4
	End Enum

	Public Enum ControllerType As Integer
		ATMEL = 1
		CPLD = 2
	End Enum

	Public Shared ReadOnly Property DeviceType() As ProntoDeviceTypes
		Get
			Dim t As ProntoDeviceTypes = ProntoDeviceTypes.UNKNOWN
			' Driver hardware codes 0, 1 and 2 map to the enum values two higher; any other code
			' yields UNKNOWN, and BOOTLOADER is never returned here.
			Select Case info.hw_type
				Case 0
					t = ProntoDeviceTypes.VARIOULTRA20
				Case 1
					t = ProntoDeviceTypes.VARIOULTRA32
				Case 2
					t = ProntoDeviceTypes.VARIOULTRA40
				Case Else
					t = ProntoDeviceTypes.UNKNOWN
			End Select

			Return t
		End Get
	End Property

	Public Shared ReadOnly Property BootloaderVersionMajor() As Integer
		Get
			' The high byte is major and the low byte minor: boot_version &H0203 gives "2.3".
			Return (info.boot_version >> 8) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property BootloaderVersionMinor() As Integer
		Get
			Return info.boot_version And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property BootloaderVersion() As String
		Get
			Return String.Format("{0}.{1}", _
													 BootloaderVersionMajor, BootloaderVersionMinor)
		End Get
	End Property

	Public Shared ReadOnly Property DriverVersionMajor() As Integer
		Get
			Return (info.drv_version >> 24) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property DriverVersionMinor() As Integer
		Get
			Return (info.drv_version >> 16) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property DriverVersionRevision() As Integer
		Get
			Return (info.drv_version >> 8) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property DriverVersionBuild() As Integer
		Get
			Return (info.drv_version) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property DriverVersion() As String
		Get
			Return String.Format("{0}.{1}.{2}.{3}", _
													 DriverVersionMajor, _
													 DriverVersionMinor, _
													 DriverVersionRevision, _
													 DriverVersionBuild _
													 )
		End Get
	End Property

	Public Shared ReadOnly Property HardwareRevisionModule() As Integer
		Get
			Return info.hw_revision_cm
		End Get
	End Property

	Public Shared ReadOnly Property HardwareRevisionMainboard() As Integer
		Get
			Return info.hw_revision_mb
		End Get
	End Property

	Public Shared ReadOnly Property PeripheralControllerType() As ControllerType
		Get
			' CType does not check the value, so a pc_type other than 1 or 2 comes back as an
			' unnamed ControllerType.
			Return CType(info.pc_type, ControllerType)
		End Get
	End Property

	Public Shared ReadOnly Property FirmwareVersionMajor() As Integer
		Get
			' Only the upper three bytes are used, so &H01020304 gives "1.2.3" and the lowest byte
			' never appears in FirmwareVersion.
			Return (info.pc_fw_version >> 24) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property FirmwareVersionMinor() As Integer
		Get
			Return (info.pc_fw_version >> 16) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property FirmwareVersionRevision() As Integer
		Get
			Return (info.pc_fw_version >> 8) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property FirmwareVersion() As String
		Get
			Return String.Format("{0}.{1}.{2}", _
													 FirmwareVersionMajor, _
													 FirmwareVersionMinor, _
													 FirmwareVersionRevision _
													 )
		End Get
	End Property

	Public Shared ReadOnly Property CpuId() As Byte()
		Get
			Return info.cpu_id
		End Get
	End Property

	Public Shared ReadOnly Property BootSDCId() As Byte()
		Get
			Return info.boot_sd_cid
		End Get
	End Property

	Public Shared Property PCBSerialNumber() As Byte()
		Get
			' Returns a new 7-byte array, leaving out the zero terminator byte that the setter
			' stores.
			Dim a() As Byte = New Byte(6) {}
			Array.Copy(info.pcb_sn, 0, a, 0, a.Length)

			Return a
		End Get
		Friend Set(ByVal Value As Byte())
			' Takes the first seven bytes of Value (Array.Copy throws if it has fewer) and forces
			' the eighth to zero before storing all eight.
			Dim temp(7) As Byte

			Array.Copy(Value, 0, temp, 0, temp.Length - 1)
			temp(7) = 0

			DriverAPI.PCBSerialNumber = temp

			info.pcb_sn = temp
		End Set
	End Property

	Public Shared Property DeviceSerialNumber() As Byte()
		Get
			Return info.device_sn
		End Get
		Friend Set(ByVal Value As Byte())
			Dim temp(7) As Byte

			' All eight bytes are copied, so Value needs at least eight.
			Array.Copy(Value, 0, temp, 0, temp.Length)

			DriverAPI.DeviceSerialNumber = temp

			info.device_sn = temp
		End Set
	End Property


	Public Shared ReadOnly Property BTMac() As Byte()
		Get
			Return info.bluetooth_mac
		End Get
	End Property

	Public Shared ReadOnly Property OSCRC() As Integer
		Get
			Return info.os_crc
		End Get
	End Property

	Public Shared ReadOnly Property OSVersionMajor() As Integer
		Get
			' Same layout as the driver version without the build byte: &H05000200 gives "5.0.2".
			Return (info.os_version >> 24) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property OSVersionMinor() As Integer
		Get
			Return (info.os_version >> 16) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property OSVersionRevision() As Integer
		Get
			Return (info.os_version >> 8) And &HFF
		End Get
	End Property

	Public Shared ReadOnly Property OSVersion() As String
		Get
			Return String.Format("{0}.{1}.{2}", _
													 OSVersionMajor, _
													 OSVersionMinor, _
													 OSVersionRevision _
													 )
		End Get
	End Property

	Friend Shared Function ReadEEPROM() As Byte()
		' Goes to the driver on each call instead of using the cached record.
		Return DriverAPI.ReadEEPROM()
	End Function

End Class
