''' <summary>
''' A time zone as the system keeps it: the 172-byte TIME_ZONE_INFORMATION block (Bias, StandardName,
''' StandardDate, StandardBias, DaylightName, DaylightDate, DaylightBias).
''' </summary>
Public Class TimeZoneInformation
	Private Const SIZE As Integer = 172
	Private Const NAME_LENGTH As Integer = 32
	Private Const STANDARD_NAME_OFFSET As Integer = 4
	Private Const DAYLIGHT_NAME_OFFSET As Integer = 88

	Private tzi() As Byte = New Byte(SIZE - 1) {}

	Public Sub New(ByVal Data() As Byte)
		Array.Copy(Data, tzi, SIZE)
	End Sub

	Public Function ToByteArray() As Byte()
		Return CType(tzi.Clone(), Byte())
	End Function

	''' <summary>
	''' Minutes that UTC is ahead of local time: UTC = local time + Bias.
	''' </summary>
	Public ReadOnly Property Bias() As Integer
		Get
			Return BitConverter.ToInt32(tzi, 0)
		End Get
	End Property

	Public ReadOnly Property StandardName() As String
		Get
			Return ReadName(STANDARD_NAME_OFFSET)
		End Get
	End Property

	Public ReadOnly Property DaylightName() As String
		Get
			Return ReadName(DAYLIGHT_NAME_OFFSET)
		End Get
	End Property

	Private Function ReadName(ByVal offset As Integer) As String
		Dim name As String = System.Text.Encoding.Unicode.GetString(tzi, offset, NAME_LENGTH * 2)
		Dim nul As Integer = name.IndexOf(ChrW(0))
		If nul >= 0 Then name = name.Substring(0, nul)
		Return name
	End Function
End Class
