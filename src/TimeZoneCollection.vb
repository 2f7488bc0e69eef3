''' <summary>
''' The time zones that the machine knows, each as a TimeZoneInformation.
''' </summary>
Public Class TimeZoneCollection
	Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of TimeZoneInformation)

	Friend Sub New()
		MyBase.New(New List(Of TimeZoneInformation))
		For Each zone As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
			Items.Add(New TimeZoneInformation(ToTimeZoneBlock(zone)))
		Next
	End Sub

	''' <summary>
	''' Builds the TIME_ZONE_INFORMATION block of a zone; a zone with daylight saving time gets its
	''' usual bias of -60 minutes, without the dates of change.
	''' </summary>
	Private Shared Function ToTimeZoneBlock(ByVal zone As TimeZoneInfo) As Byte()
		Dim tzi() As Byte = New Byte(171) {}
		BitConverter.GetBytes(CInt(-zone.BaseUtcOffset.TotalMinutes)).CopyTo(tzi, 0)
		WriteName(zone.StandardName, tzi, 4)
		WriteName(zone.DaylightName, tzi, 88)
		If zone.SupportsDaylightSavingTime Then BitConverter.GetBytes(-60).CopyTo(tzi, 168)
		Return tzi
	End Function

	Private Shared Sub WriteName(ByVal name As String, ByVal tzi() As Byte, ByVal offset As Integer)
		If name.Length > 31 Then name = name.Substring(0, 31)
		System.Text.Encoding.Unicode.GetBytes(name).CopyTo(tzi, offset)
	End Sub
End Class
