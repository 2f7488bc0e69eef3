''' <summary>
''' Exposes the lock and mode switch states as read-only shared properties, each read from DriverAPI
''' on every access.
''' </summary>
Public Class DeviceButtons
	Public Shared ReadOnly Property LockSwitch() As Boolean
		Get
			Return DriverAPI.LockSwitchOn
		End Get
	End Property

	Public Shared ReadOnly Property ModeSwitch() As Boolean
		Get
			Return DriverAPI.ModeSwitchON
		End Get
	End Property
End Class
