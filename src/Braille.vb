''' <summary>
''' Drives a braille display through DriverAPI and relays input from the shared VarioUltraInputEx
''' events. The constructor chooses the display type and cell count. For the internal device it also
''' subscribes the private Fire methods, which re-raise each input as this class's own events.
''' UpdateDots and DisplayPower act only when the type is BuiltinDisplay. Dot pressure is offered
''' raw, clamped to 1..254, and as a percentage mapped between the two calibration values cached in
''' brl_calibration_info. Dispose detaches the input handlers once.
''' </summary>
Public Class Braille
    Inherits BrailleDisplayBase

    ''' <summary>
    ''' Only None and BuiltinDisplay are ever assigned by the constructors.
    ''' </summary>
    Private Enum enBrailleDisplayType As Byte
        None = 0
        BuiltinDisplay
        VarioAuto
        Vario25
        Vario40
        Vario80
        DM80
    End Enum
    Private Enum enDeviceCommChannel As Byte
        None = 0
        InternalPort
        Serial
        IrDA
        USB
        Bluetooth
        HID
    End Enum

    Public Structure BrailleCalibrationInfo
        Public ValueFor160V As Integer
        Public ValueFor200V As Integer
        Public Pressure As Integer
        Public Calibrated As Integer
    End Structure

    Public Event OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Event OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)

    Public Event OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long)
    Public Event OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long)
    Public Event OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Event OnModeSwitchKey(ByVal State As Boolean, ByVal TimeStamp As Long)

    Public Property DotPressurePercent() As Integer
        Get
            Dim res As Integer
            ' Without calibration a fixed 50 is reported and the driver is left untouched.
            If Not IsCalibrated Then
                Return 50
            End If

            Dim actpressure As Integer = DriverAPI.BrailleDotPressure

            ' Equal calibration values would make the mapping below divide by zero, so 100 is
            ' reported instead.
            If brl_calibration_info.ValueFor160V = brl_calibration_info.ValueFor200V Then
                Return 100
            ElseIf actpressure > brl_calibration_info.ValueFor160V Then
                DriverAPI.BrailleDotPressure = brl_calibration_info.ValueFor160V
                res = 0
            ElseIf actpressure < brl_calibration_info.ValueFor200V Then
                DriverAPI.BrailleDotPressure = brl_calibration_info.ValueFor200V
                res = 100
            Else
                ' With ValueFor160V 200, ValueFor200V 100 and a raw value of 150, the result is
                ' 100*50/100 = 50.
                res = CInt(100 * (brl_calibration_info.ValueFor160V - actpressure) / (brl_calibration_info.ValueFor160V - brl_calibration_info.ValueFor200V))
            End If

            Return res
        End Get
        Set(ByVal value As Integer)
            ' Writes are ignored while uncalibrated, so the raw pressure stays as it was.
            If Not IsCalibrated Then
                Return
            End If
            If value < 0 Then
                value = 0
            End If
            If value > 100 Then
                value = 100
            End If
            ' This is the inverse of the getter. With 200 and 100 as calibration values, setting
            ' 50 writes 200 - 50*100/100 = 150.
            DriverAPI.BrailleDotPressure = CInt(brl_calibration_info.ValueFor160V - value * (brl_calibration_info.ValueFor160V - brl_calibration_info.ValueFor200V) / 100)
        End Set
    End Property

    Friend Property DotPressure() As Integer
        Get
            Return DriverAPI.BrailleDotPressure
        End Get
        Set(ByVal value As Integer)
            ' The raw setter clamps to 1..254 and does not check calibration.
            If value > 254 Then
                value = 254
            End If
            If value < 1 Then
                value = 1
            End If
            DriverAPI.BrailleDotPressure = value
        End Set
    End Property

    Public Property DotPressureCalibrationData() As BrailleCalibrationInfo
        Get
            Return brl_calibration_info
        End Get
        Friend Set(ByVal value As BrailleCalibrationInfo)
            brl_calibration_info = value
            DriverAPI.BrailleCalibrationData = value
        End Set
    End Property

    Public ReadOnly Property IsCalibrated() As Boolean
        Get
            Dim bIsCalibrated As Boolean = False
            Try
                ' This reads the driver's data rather than the cache. Any exception during the
                ' read yields False.
                bIsCalibrated = (DriverAPI.BrailleCalibrationData.Calibrated = 202)
            Catch ex As Exception
            End Try
            Return bIsCalibrated
        End Get
    End Property

    ''' <summary>
    ''' These forwarders exist so that AddressOf can attach them to the input events. They pass the
    ''' timestamp through unchanged.
    ''' </summary>
    Private Sub FireBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
        RaiseEvent OnBrailleKeys(Keys, TimeStamp)
    End Sub
    Private Sub FireDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
        RaiseEvent OnDisplayKeys(Keys, TimeStamp)
    End Sub

    Private Sub FireSensor(ByVal Sensor As Short, ByVal TimeStamp As Long)
        RaiseEvent OnSensor(Sensor, TimeStamp)
    End Sub
    Private Sub FireJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long)
        RaiseEvent OnJoystick(Direction, TimeStamp)
    End Sub
    Private Sub FireKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
        RaiseEvent OnKey(Keys, TimeStamp)
    End Sub
    Private Sub FireModeSwitchKey(ByVal State As Boolean, ByVal TimeStamp As Long)
        RaiseEvent OnModeSwitchKey(State, TimeStamp)
    End Sub

    Public Overrides Sub ClearDisplay()
        ClearDots()
    End Sub

    Public Overrides Sub UpdateDots(Optional ByVal Async As Boolean = False)
		' For any other display type the buffer and text are kept but nothing is sent.
		Select Case brl_display_type
			Case enBrailleDisplayType.BuiltinDisplay
                DriverAPI.BrailleOutput(brl_cells, brl_text.ToString(), Async)
        End Select
	End Sub

    Private disposed As Boolean = False
    Private brl_display_type As enBrailleDisplayType
	Private brl_comm_port As enDeviceCommChannel
    Private brl_calibration_info As BrailleCalibrationInfo
    Public WriteOnly Property DisplayPower() As Boolean
        Set(ByVal value As Boolean)
            Select Case brl_display_type
                Case enBrailleDisplayType.BuiltinDisplay
                    DriverAPI.BrailleDisplayPower = value
            End Select
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        brl_display_type = enBrailleDisplayType.None
        brl_comm_port = enDeviceCommChannel.None
        brl_calibration_info = DriverAPI.BrailleCalibrationData
        ' A one-cell buffer makes CellCount report 1 before any device is chosen.
        brl_cells = New Byte(0 To 0) {}
    End Sub

    Public Sub New(ByVal Device As String, ByVal Port As String)
        MyBase.New()

        ' The match ignores case. Any other name leaves the type as None, attaches no handlers,
        ' and keeps the base class's empty buffer.
        Select Case Device.ToUpper
            Case "INTERNAL"
                brl_display_type = enBrailleDisplayType.BuiltinDisplay
                brl_comm_port = enDeviceCommChannel.InternalPort
                brl_calibration_info = DriverAPI.BrailleCalibrationData

				' An unlisted device type leaves the buffer empty, so CellCount is 0 and SetDots
				' copies nothing.
				Select Case DeviceInfo.DeviceType
                    Case DeviceInfo.ProntoDeviceTypes.VARIOULTRA20
                        brl_cells = New Byte(0 To 20 - 1) {}
                    Case DeviceInfo.ProntoDeviceTypes.VARIOULTRA32
                        brl_cells = New Byte(0 To 32 - 1) {}
                    Case DeviceInfo.ProntoDeviceTypes.VARIOULTRA40
                        brl_cells = New Byte(0 To 40 - 1) {}
                End Select

                ' These are shared events, so they keep this instance reachable until Dispose
                ' removes the handlers.
                AddHandler VarioUltraInputEx.OnBrailleKeys, New VarioUltraInputEx.OnBrailleKeysEventHandler(AddressOf FireBrailleKeys)
                AddHandler VarioUltraInputEx.OnDisplayKeys, New VarioUltraInputEx.OnDisplayKeysEventHandler(AddressOf FireDisplayKeys)
                AddHandler VarioUltraInputEx.OnSensor, New VarioUltraInputEx.OnSensorEventHandler(AddressOf FireSensor)
                AddHandler VarioUltraInputEx.OnJoystick, New VarioUltraInputEx.OnJoystickEventHandler(AddressOf FireJoystick)
                AddHandler VarioUltraInputEx.OnKey, New VarioUltraInputEx.OnKeyEventHandler(AddressOf FireKey)
                AddHandler VarioUltraInputEx.OnModeSwitch, New VarioUltraInputEx.OnModeSwitchEventHandler(AddressOf FireModeSwitchKey)
        End Select
    End Sub

    Public Sub Dispose()
        ' The flag makes a second call a no-op. RemoveHandler matches each new delegate by its
        ' target and method.
        If Not (disposed) Then
            RemoveHandler VarioUltraInputEx.OnBrailleKeys, New VarioUltraInputEx.OnBrailleKeysEventHandler(AddressOf FireBrailleKeys)
            RemoveHandler VarioUltraInputEx.OnDisplayKeys, New VarioUltraInputEx.OnDisplayKeysEventHandler(AddressOf FireDisplayKeys)
            RemoveHandler VarioUltraInputEx.OnSensor, New VarioUltraInputEx.OnSensorEventHandler(AddressOf FireSensor)
            RemoveHandler VarioUltraInputEx.OnJoystick, New VarioUltraInputEx.OnJoystickEventHandler(AddressOf FireJoystick)
            RemoveHandler VarioUltraInputEx.OnKey, New VarioUltraInputEx.OnKeyEventHandler(AddressOf FireKey)
            RemoveHandler VarioUltraInputEx.OnModeSwitch, New VarioUltraInputEx.OnModeSwitchEventHandler(AddressOf FireModeSwitchKey)
            disposed = True
        End If
    End Sub

End Class
