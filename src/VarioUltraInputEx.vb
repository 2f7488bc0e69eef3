' Wraps one shared DeviceInputEx source and turns its raw driver events into typed shared events,
' and it also keeps the key debounce time in an XML file in the user directory. Every raw event
' first goes out unchanged through OnDeviceEvent and is then dispatched by its Id into a narrower
' event. Braille-key packets are split into three bit groups, and each group is raised only when
' it differs from the last value seen. The static constructor restores the saved debounce time
' into the driver, or writes the driver's current value when nothing usable is saved.
Imports System.Xml

Public Class VarioUltraInputEx
    Friend Shared Event OnDeviceEvent(ByVal DevEvent As DeviceEvent)
    Public Shared Event OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long)
    Public Shared Event OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnModeSwitch(ByVal Key As Boolean, ByVal TimeStamp As Long)
    Public Shared Event OnLockSwitch(ByVal Key As Boolean, ByVal TimeStamp As Long)
    Public Shared Event OnPowerKey(ByVal Key As Boolean, ByVal TimeStamp As Long)
    Public Shared Event OnInputChanged(ByVal PressedKeyCount As Integer, ByVal TimeStamp As Long)
    Friend Shared Event OnPowerEvent(ByVal data As NativeStructures.POWER_EV_DATA, ByVal TimeStamp As Long)
    Friend Shared Event OnSystemNotification(ByVal data As NativeStructures.SYS_NOTIF_EV_DATA, ByVal TimeStamp As Long)
    Public Shared Event OnPotentiometer(ByVal Data As Integer)
#Disable Warning BC42102 ' XML comment block is not well-formed
    ''' <param name="AudioFlags"></param>
    ''' <param name="TimeStamp">Amount of time in milliseconds, has elapsed, since VarioUltra was powered on in OEM mode.
    ''' </param>
    <CLSCompliant(False)> _
    Public Shared Event OnAudio(ByVal AudioFlags As NativeConstants.AUDIO_DATA_FLAGS, ByVal TimeStamp As Long)
#Enable Warning BC42102 ' XML comment block is not well-formed
    Friend Shared Event OnBTEvent(ByVal eventId As NativeConstants.BT_EVENT_ID, ByVal btEvent As NativeStructures.BT_EVENT_UNION)
    Friend Shared Event OnBrlDispModeEvent(ByVal ev As NativeStructures.BRLDISP_MODE_EV_DATA)
    Public Shared Event OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String)
    Public Shared Event OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean)
    Public Shared Event OnHidSimMessage(ByVal msgID As Integer)

    ''' <summary>
    ''' Created at type initialization, so the Handles clauses below are wired before any caller can
    ''' subscribe to this class's events.
    ''' </summary>
    Private Shared WithEvents inp As New DeviceInputEx

    Private Const KEYS_DEBOUNCE_SETTINGS_FILENAME As String = "KeysDebounceTime.xml"
    Private Const KEYS_DEBOUNCE_TIME_ELEMENT As String = "keysDebounceTime"
    Private Const MINIMUM_ALLOWED_DEBOUNCE_TIME As UInteger = 10
    Private Const MAXIMUM_ALLOWED_DEBOUNCE_TIME As UInteger = 5000

    ''' <summary>
    ''' A failed load leaves savedDebounceTime at 0, and 0 is below the minimum of 10, so the
    ''' driver's current value is written out instead. A saved value above 5000 makes the setter
    ''' throw, the throw is swallowed, and the driver keeps its value.
    ''' </summary>
    Shared Sub New()
        Dim savedDebounceTime As UInteger = 0
        Try
            savedDebounceTime = LoadKeysDebounceTime()
        Catch ex As Exception
        End Try
        Try
            If savedDebounceTime >= MINIMUM_ALLOWED_DEBOUNCE_TIME Then
                KeysDebounceTime = savedDebounceTime
            Else
                SaveKeysDebounceTime(KeysDebounceTime)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Blocks instancing, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Keys() As Byte()
        Get
            Return DriverAPI.Keys
        End Get
    End Property

    <CLSCompliant(False)> _
    Public Shared Property KeysDebounceTime() As UInteger
        Get
            Return DriverAPI.KeysDebounceTime
        End Get
        Set(ByVal value As UInteger)
            ' Accepts only 10 through 5000 inclusive, checked against the constants rather than
            ' the message text. An accepted value is applied to the driver and then persisted.
            If value < MINIMUM_ALLOWED_DEBOUNCE_TIME OrElse value > MAXIMUM_ALLOWED_DEBOUNCE_TIME Then
                Throw New ArgumentOutOfRangeException("Value should be between 10 and 50 ms")
            End If
            DriverAPI.KeysDebounceTime = value
            SaveKeysDebounceTime(value)
        End Set
    End Property

    ''' <summary>
    ''' A missing file raises FileNotFoundException. Malformed XML or non-numeric text raises a
    ''' generic exception instead. A document with no keysDebounceTime child returns 0, which the
    ''' static constructor treats as not saved.
    ''' </summary>
    Private Shared Function LoadKeysDebounceTime() As UInteger
        Dim result As UInteger = 0
        Dim xmlDoc As New XmlDocument
        Dim filePath As String = System.IO.Path.Combine(Utilities.UserDirectory, KEYS_DEBOUNCE_SETTINGS_FILENAME)
        If Not IO.File.Exists(filePath) Then
            Throw New IO.FileNotFoundException(filePath)
        Else
            Try
                xmlDoc.Load(filePath)
                ' Only direct children of the root are searched, and the first child whose name
                ' matches wins.
                For Each node As XmlNode In xmlDoc.DocumentElement
                    If node.Name = KEYS_DEBOUNCE_TIME_ELEMENT Then
                        result = Convert.ToUInt32(node.InnerText)
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Throw New Exception("Could not retrive the keysDebounceTime")
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' A fresh document holding just CONFIGURATION with the one element is built each time and
    ''' overwrites the file. Save errors are ignored, so the in-driver value can differ from the
    ''' file.
    ''' </summary>
    Private Shared Sub SaveKeysDebounceTime(ByVal debounceTime As UInteger)

        Dim settingFile As New XmlDocument
        Dim config As XmlNode = settingFile.CreateElement("CONFIGURATION")

        Dim keysDebounceTimeNode As XmlNode = settingFile.CreateElement(KEYS_DEBOUNCE_TIME_ELEMENT)
        Try
            keysDebounceTimeNode.InnerText = debounceTime.ToString
            config.AppendChild(keysDebounceTimeNode)
            settingFile.AppendChild(config)
            settingFile.Save(System.IO.Path.Combine(Utilities.UserDirectory, KEYS_DEBOUNCE_SETTINGS_FILENAME))
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub inp_OnDeviceEvent(ByVal devEvent As DeviceEvent) Handles inp.OnDeviceEvent

        ' Raised for every event before dispatch, including ids that get no typed event below.
        RaiseEvent OnDeviceEvent(devEvent)

        ' Static locals in a Shared method form one copy for the whole process. Because they start
        ' at 0, an all-released first packet raises nothing.
        Static LastBrailleKeysPressed As Integer = 0
        Static LastDisplayKeysPressed As Integer = 0
        Static LastSensorsPressed As Short = 0

        Select Case devEvent.Id
            Case NativeConstants.DRV_EVENT_ID.EVID_AUDIO
                RaiseEvent OnAudio(CType(devEvent.Data, NativeStructures.AUDIO_EV_DATA).Flags, devEvent.TimeStamp)
            Case NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS
                With CType(devEvent.Data, NativeStructures.BRAILLE_KEYS_EV_DATA)
                    ' keys_0 supplies bits 0–7, and bits 6–7 of keys_1 move up to bits 8–9. For
                    ' example, keys_0 = &H05 and keys_1 = &HC3 give (&HC3 And 192) = &HC0, which
                    ' shifts to &H300, so brailleKeys = &H305. DisplayKeys then takes the low six
                    ' bits, &H03.
                    Dim brailleKeys As Integer = .keys_0 Or (CInt(.keys_1 And 192) << 2)
                    Dim DisplayKeys As Integer = .keys_1 And 63
                    Dim sensors As Short = .keys_2
                    ' Each group is compared on its own, so a packet where only the sensors
                    ' changed raises OnSensor alone.
                    If LastBrailleKeysPressed <> brailleKeys Then
                        RaiseEvent OnBrailleKeys(brailleKeys, devEvent.TimeStamp)
                        LastBrailleKeysPressed = brailleKeys
                    End If
                    If LastDisplayKeysPressed <> DisplayKeys Then
                        RaiseEvent OnDisplayKeys(DisplayKeys, devEvent.TimeStamp)
                        LastDisplayKeysPressed = DisplayKeys
                    End If
                    If LastSensorsPressed <> sensors Then
                        RaiseEvent OnSensor(sensors, devEvent.TimeStamp)
                        LastSensorsPressed = sensors
                    End If
                End With
            ' Error and keyboard events are deliberately absorbed, reaching subscribers only
            ' through OnDeviceEvent above.
            Case NativeConstants.DRV_EVENT_ID.EVID_ERROR
            Case NativeConstants.DRV_EVENT_ID.EVID_JOYSTICK
                With CType(devEvent.Data, NativeStructures.JOYSTICK_EV_DATA)
                    RaiseEvent OnJoystick(.direction, devEvent.TimeStamp)
                End With
            Case NativeConstants.DRV_EVENT_ID.EVID_KEYBOARD
            Case NativeConstants.DRV_EVENT_ID.EVID_POWER
                RaiseEvent OnPowerEvent(CType(devEvent.Data, NativeStructures.POWER_EV_DATA), devEvent.TimeStamp)
            Case NativeConstants.DRV_EVENT_ID.EVID_SYSTEM_NOTIFICATION
                RaiseEvent OnSystemNotification(CType(devEvent.Data, NativeStructures.SYS_NOTIF_EV_DATA), devEvent.TimeStamp)
            Case NativeConstants.DRV_EVENT_ID.EVID_SYSTEM_KEYS
                With CType(devEvent.Data, NativeStructures.SYSTEM_KEYS_EV_DATA)
                    RaiseEvent OnKey(.keys, devEvent.TimeStamp)
                End With
            Case NativeConstants.DRV_EVENT_ID.EVID_MODE_SWITCH_KEY
                With CType(devEvent.Data, NativeStructures.MODE_SWITCH_KEY_EV_DATA)
                    ' Any nonzero Value counts as pressed or on. The lock switch and power key
                    ' below follow the same rule.
                    RaiseEvent OnModeSwitch(.Value <> 0, devEvent.TimeStamp)
                End With
            Case NativeConstants.DRV_EVENT_ID.EVID_LOCK_SWITCH_KEY
                With CType(devEvent.Data, NativeStructures.LOCK_SWITCH_KEY_EV_DATA)
                    RaiseEvent OnLockSwitch(.Value <> 0, devEvent.TimeStamp)
                End With
            Case NativeConstants.DRV_EVENT_ID.EVID_POWER_KEY
                With CType(devEvent.Data, NativeStructures.POWER_KEY_EV_DATA)
                    RaiseEvent OnPowerKey(.Value <> 0, devEvent.TimeStamp)
                End With

            Case NativeConstants.DRV_EVENT_ID.EVID_BT
                With CType(devEvent.Data, NativeStructures.BT_EV_DATA)
                    ' Bluetooth events, like HID simulation messages below, are passed on without
                    ' the timestamp.
                    RaiseEvent OnBTEvent(.eventID, .btEvent)
                End With
            Case NativeConstants.DRV_EVENT_ID.EVID_BRL_EMU
                RaiseEvent OnBrlDispModeEvent(CType(devEvent.Data, NativeStructures.BRLDISP_MODE_EV_DATA))
            Case NativeConstants.DRV_EVENT_ID.EVID_INPUT_CHANGED
                With CType(devEvent.Data, NativeStructures.INPUT_CHANGED_EV_DATA)
                    RaiseEvent OnInputChanged(.pressedKeyCount, devEvent.TimeStamp)
                End With
            Case NativeConstants.DRV_EVENT_ID.EVID_BT_HID_SIM_MSG
                With CType(devEvent.Data, NativeStructures.HID_MSG_DATA)
                    RaiseEvent OnHidSimMessage(.messageID)
                End With

        End Select
    End Sub

    ''' <summary>
    ''' Media and port notifications come from inp as separate events, not as DeviceEvent ids, and
    ''' are relayed unchanged.
    ''' </summary>
    Private Shared Sub inp_OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean) Handles inp.OnMediaChanged
        RaiseEvent OnMediaChanged(Path, Inserted)
    End Sub

    Private Shared Sub inp_OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String) Handles inp.OnPortChange
        RaiseEvent OnPortChange(Arrival, PortName)
    End Sub

End Class
