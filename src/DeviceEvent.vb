Imports System.Runtime.InteropServices

''' <summary>
''' Wraps one driver event: a fixed header followed directly by a payload whose layout depends
''' on the header id.
''' </summary>
Friend Class DeviceEvent
	''' <summary>
	''' Header copied from native memory by FromIntPtr; Id and TimeStamp both read from it, so it
	''' must be set before either property is used.
	''' </summary>
	Private hdr As NativeStructures.EVENT_HEADER = Nothing
	''' <summary>
	''' Decoded payload, set only when the header id has a matching case in FromIntPtr; otherwise it
	''' stays Nothing.
	''' </summary>
	Private evData As EventData = Nothing

	Public ReadOnly Property Id() As NativeConstants.DRV_EVENT_ID
		Get
			Return hdr.id
		End Get
	End Property

	''' <summary>
	''' Returned exactly as the driver wrote it, with no unit conversion.
	''' </summary>
	Public ReadOnly Property TimeStamp() As Int32
		Get
			Return hdr.time_stamp
		End Get
	End Property

	''' <summary>
	''' Callers cast this to the payload structure matching Id, and must allow for Nothing.
	''' </summary>
	Public ReadOnly Property Data() As EventData
		Get
			Return evData
		End Get
	End Property

	''' <summary>
	''' evPtr must point to a header followed by the payload for its id.
	''' </summary>
	Public Shared Function FromIntPtr(ByVal evPtr As IntPtr) As DeviceEvent
		' The instance is filled field by field here, because the private fields are reachable
		' from this shared method of the same class.
		Dim ev As New DeviceEvent

		Try
			' The header is read first because its id decides which payload structure follows; the
			' payload pointer is offset by the header's marshaled size, so a 0x1000 event pointer
			' with an 8-byte header puts the payload at 0x1008.
			ev.hdr = Marshal.PtrToStructure(evPtr, GetType(NativeStructures.EVENT_HEADER))
			' The payload starts right after the header.
			Dim payload As New IntPtr(evPtr.ToInt64 + Marshal.SizeOf(GetType(NativeStructures.EVENT_HEADER)))

			' For an id not listed here, Data stays Nothing while Id and TimeStamp are still
			' filled.
			Select Case ev.hdr.id
				' Each case copies Marshal.SizeOf of its structure starting at payload, so the
				' driver's buffer must hold at least that many bytes.
				Case NativeConstants.DRV_EVENT_ID.EVID_ERROR
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.ERROR_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_KEYBOARD
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.KEYBOARD_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.BRAILLE_KEYS_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_SYSTEM_KEYS
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.SYSTEM_KEYS_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_JOYSTICK
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.JOYSTICK_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_AUDIO
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.AUDIO_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_POWER
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.POWER_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_SYSTEM_NOTIFICATION
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.SYS_NOTIF_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_BT
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.BT_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_BRL_EMU
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.BRLDISP_MODE_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_MODE_SWITCH_KEY
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.MODE_SWITCH_KEY_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_LOCK_SWITCH_KEY
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.LOCK_SWITCH_KEY_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_POWER_KEY
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.POWER_KEY_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_DEV_EMU
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.DEVICE_EMULATION_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_INPUT_CHANGED
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.INPUT_CHANGED_EV_DATA))
				Case NativeConstants.DRV_EVENT_ID.EVID_BT_HID_SIM_MSG
					ev.evData = Marshal.PtrToStructure(payload, GetType(NativeStructures.HID_MSG_DATA))
			End Select
		Catch ex As Exception
			' Any exception while reading the header or payload, including a payload that cannot
			' be assigned to EventData, yields Nothing rather than a partly filled event.
			Return Nothing
		End Try

		' Id and TimeStamp are filled here even when Data is still Nothing.
		Return ev
	End Function

End Class
