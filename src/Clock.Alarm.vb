Imports System.Threading

Partial Public Class Clock

	''' <summary>
	''' Creates the alarm window and the list of zones, and reads the zone in force.
	''' </summary>
	Shared Sub New()
		alr_ntfy = New AlarmNotifier
		time_zones = New TimeZoneCollection
		Dim tzi() As Byte = New Byte(171) {}
		NativeMethods.GetTimeZoneInformation(tzi)
		curr_tzi = New TimeZoneInformation(tzi)
	End Sub

	''' <summary>
	''' Waits on the named event that CeRunAppAtTime sets at the alarm time and posts the alarm to
	''' the window, until CancelAlarm clears alr_th_running and sets the event to wake it.
	''' </summary>
	Private Shared Sub AlarmThread()
		alr_th_running = True
		alrev = NativeMethods.CreateEvent(IntPtr.Zero, False, False, "ProntoAlarm")
		While alr_th_running
			If NativeMethods.WaitForSingleObject(alrev, NativeConstants.INFINITE) = NativeConstants.WAIT_OBJECT_0 AndAlso alr_th_running Then
				alr_ntfy.Notify()
			End If
		End While
	End Sub

	Private Shared Sub DateToSYSTIME(ByVal Value As Date, ByRef st As NativeStructures.SYSTIME)
		st.wYear = CShort(Value.Year)
		st.wMonth = CShort(Value.Month)
		st.wDayOfWeek = CShort(Value.DayOfWeek)
		st.wDay = CShort(Value.Day)
		st.wHour = CShort(Value.Hour)
		st.wMinute = CShort(Value.Minute)
		st.wSecond = CShort(Value.Second)
		st.wMilliseconds = CShort(Value.Millisecond)
	End Sub

End Class
