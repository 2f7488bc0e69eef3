''' <summary>
''' Holds two bit-flag enums whose members are single bits, so values combine with Or into one mask.
''' </summary>
Public Class DeviceNotificationMask
	<Flags()> Public Enum DeviceKeys As Integer
		None = 0
		S1 = 1
		S2 = 2
		S3 = 4
		S4 = 8
	End Enum

	<Flags()> Public Enum WakeUpEvents As Integer
		None = 0
		Keyboard = 1
		BrailleKeys = 2
		SystemKeys = 4
		Joystick = 8
		AmbientData = 16
		CompassData = 32
		StatusChanged = 64
		RuntimeError = 128
	End Enum

End Class
