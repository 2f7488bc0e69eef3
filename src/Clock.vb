' Wraps the device clock, the time zone and one scheduled alarm in shared members that call into
' coredll. Setting AlarmTime registers a named event with CeRunAppAtTime and, if alr_th_running is
' False, starts a thread on AlarmThread; CancelAlarm clears that flag and sets alrev. Alarm
' messages reach an AlarmNotifier window, whose event is forwarded as Clock.OnAlarm. Time zone
' changes are applied, saved to TimeZone.bin in the user directory and re-applied from there by
' RestoreTimeZone.
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Partial Public Class Clock
	''' <summary>
	''' func takes one of the EVENT_* codes declared below; CancelAlarm passes EVENT_SET.
	''' </summary>
	Private Declare Function EventModify Lib "coredll" (ByVal hEvent As IntPtr, ByVal func As Integer) As Integer

	''' <summary>
	''' Equals WM_USER, the first message number free for private use, so it cannot clash with
	''' system window messages.
	''' </summary>
	Private Const WM_USER_KERNEL_ALARM As Integer = 1024
	Private Shared alr_time As NativeStructures.SYSTIME
	Private Shared alr_th As Thread
	Private Shared alr_th_running As Boolean

	Private Shared alrev As IntPtr
	Private Shared time_zones As TimeZoneCollection
	Private Shared curr_tzi As TimeZoneInformation

	Public Shared Event OnAlarm(ByVal AlarmTime As DateTime)
	Private Shared WithEvents alr_ntfy As AlarmNotifier

	Private Shared Sub alr_ntfy_OnAlarm(ByVal AlarmTime As System.DateTime) Handles alr_ntfy.OnAlarm
		RaiseEvent OnAlarm(AlarmTime)
	End Sub


	Public Shared Property AlarmTime() As DateTime
		Get
			Return New DateTime(alr_time.wYear, alr_time.wMonth, alr_time.wDay, alr_time.wHour, alr_time.wMinute, _
												alr_time.wSecond, alr_time.wMilliseconds)
		End Get
		Set(ByVal Value As Date)
			DateToSYSTIME(Value, alr_time)

			Dim appName As String = "\\.\Notifications\NamedEvents\ProntoAlarm"
			' The prefix makes CeRunAppAtTime signal a named event at alr_time rather than launch
			' a program.
			NativeMethods.CeRunAppAtTime(appName, alr_time)

			If Not alr_th_running Then
				alr_th = New Threading.Thread(AddressOf AlarmThread)
				alr_th.Start()
				Threading.Thread.Sleep(100)
			End If
		End Set
	End Property

	Public Shared Sub CancelAlarm()
		' New Date(0) is midnight on 1 January of year 1, so the alarm is rescheduled to a moment
		' long past; this goes through the setter, which may itself start the alarm thread.
		AlarmTime = New Date(0)

		' The flag is cleared before alrev is signalled, so anything that wakes on the event
		' already reads False; an alrev of zero means there is no handle to signal.
		alr_th_running = False
		If alrev.ToInt32 <> 0 Then EventModify(alrev, EVENT_SET)
		Threading.Thread.Sleep(100)
	End Sub

	Private Const EVENT_PULSE As Integer = 1
	Private Const EVENT_RESET As Integer = 2
	Private Const EVENT_SET As Integer = 3

	''' <summary>
	''' Reads and writes local time through GetLocalTime and SetLocalTime, exactly as LocalTime
	''' does.
	''' </summary>
	Public Shared Property SystemTime() As Date
		Get
			Dim st As NativeStructures.SYSTIME = Nothing
			NativeMethods.GetLocalTime(st)
			Return New DateTime(st.wYear, st.wMonth, st.wDay, st.wHour, st.wMinute, _
													st.wSecond, st.wMilliseconds)

		End Get
		Set(ByVal Value As Date)
			Dim st As NativeStructures.SYSTIME

			DateToSYSTIME(Value, st)

			NativeMethods.SetLocalTime(st)
		End Set
	End Property

	Public Shared Property LocalTime() As Date
		Get
			Dim st As NativeStructures.SYSTIME = Nothing
			NativeMethods.GetLocalTime(st)
			Return New DateTime(st.wYear, st.wMonth, st.wDay, st.wHour, st.wMinute, _
													st.wSecond, st.wMilliseconds)

		End Get
		Set(ByVal Value As Date)
			Dim st As NativeStructures.SYSTIME

			DateToSYSTIME(Value, st)

			NativeMethods.SetLocalTime(st)
		End Set
	End Property

	''' <summary>
	''' Changes the time zone information
	''' </summary>
	''' <param name="tzice">The byte formatted structure containing the information</param>
	''' <returns>A boolean, whether the function has succeeded or not</returns>
	Private Declare Function SetTimeZoneInformation Lib "coredll" (ByVal tzice() As Byte) As Boolean

	Public Shared Property TimeZone() As TimeZoneInformation
		Get
			Return curr_tzi
		End Get
		Set(ByVal Value As TimeZoneInformation)
			' UTC is captured before the zone changes and written back afterwards, so absolute
			' time stays fixed and only the local reading shifts by the new bias.
			Dim st As NativeStructures.SYSTIME = Nothing
			NativeMethods.GetSystemTime(st)

			curr_tzi = Value
			Dim tzice() As Byte = curr_tzi.ToByteArray

			SetTimeZoneInformation(tzice)

			' FileMode.Create overwrites any earlier file, so it holds only the most recent zone
			' for RestoreTimeZone.
			Dim fs As New FileStream(Utilities.UserDirectory & "\TimeZone.bin", FileMode.Create)
			fs.Write(tzice, 0, tzice.Length)
			fs.Close()

			NativeMethods.SetSystemTime(st)
		End Set
	End Property

	Public Shared ReadOnly Property TimeZones() As TimeZoneCollection
		Get
			Return time_zones
		End Get
	End Property

	Public Shared Function StringToDate(ByVal Culture As String, ByVal DateTimeString As String) As Date
		' NoCurrentDateDefault gives a time-only string such as "14:30" the date 1 January of year
		' 1 instead of today; True lets user overrides of the culture apply.
		Dim ci As New System.Globalization.CultureInfo(Culture, True)

		' parse the string using the given culture
		Return Date.Parse(DateTimeString, ci, _
																 System.Globalization.DateTimeStyles.NoCurrentDateDefault)
	End Function

	Public Shared Function DateToString(ByVal Culture As String, ByVal D As Date) As String
		Dim ci As New System.Globalization.CultureInfo(Culture, True)

		Dim dfi As System.Globalization.DateTimeFormatInfo = ci.DateTimeFormat

		' Joins the culture's short date and short time patterns, for en-US "M/d/yyyy h:mm tt".
		Return Format(D, dfi.ShortDatePattern & " " & dfi.ShortTimePattern)
	End Function

	Public Shared Sub RestoreTimeZone()
		'get timezone information
		Dim tzi() As Byte = New Byte(171) {}
		' The buffer holds 172 bytes; the saved file is preferred, and the system's current zone
		' is used when no file exists.
		If File.Exists(Utilities.UserDirectory & "\TimeZone.bin") Then
			Dim fs As FileStream = New FileStream(Utilities.UserDirectory & "\TimeZone.bin", FileMode.Open)
			fs.Read(tzi, 0, 172)
			fs.Close()
		Else
			NativeMethods.GetTimeZoneInformation(tzi)
		End If

		curr_tzi = New TimeZoneInformation(tzi)

		Dim st As NativeStructures.SYSTIME = Nothing
		NativeMethods.GetSystemTime(st)

		Dim tzice() As Byte = curr_tzi.ToByteArray

		SetTimeZoneInformation(tzice)

		NativeMethods.SetSystemTime(st)
	End Sub

	Private Class AlarmNotifier
		Inherits MessageWindow

		Public Event OnAlarm(ByVal AlarmTime As DateTime)

		''' <summary>
		''' Only WM_USER_KERNEL_ALARM is acted on; the event carries Now, the time the message is
		''' handled, not the scheduled time.
		''' </summary>
		Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
			Select Case m.Msg
				Case Clock.WM_USER_KERNEL_ALARM
					RaiseEvent OnAlarm(Now)
			End Select
		End Sub

		Public Sub Notify()
			Dim msg As New Microsoft.WindowsCE.Forms.Message
			msg.HWnd = Me.Hwnd
			msg.Msg = WM_USER_KERNEL_ALARM
			msg.LParam = IntPtr.Zero
			msg.WParam = IntPtr.Zero

			' Posting queues the message, so OnAlarm is raised later from WndProc on the thread
			' that pumps this window, not inside the caller of Notify.
			MessageWindow.PostMessage(msg)
		End Sub
	End Class
	Private Shared disposed As Boolean

	Public Shared Sub Dispose()
		If Not disposed Then
			CancelAlarm()
			disposed = True
		End If
	End Sub
End Class
