Imports System.Collections.Concurrent
Imports System.IO
Imports Xunit

Public Class InputTests
    Inherits StandInTest

    ''' <summary>
    ''' Releases all keys, so that the next key event is a change.
    ''' </summary>
    Private Shared Sub ReleaseKeys()
        ' Sends key state 0, then waits for the input-changed event, so the release is handled
        ' before the caller goes on. The wait's result is not checked.
        SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 0)
        Dim released As Boolean = False
        Dim handler As VarioUltraInputEx.OnInputChangedEventHandler = Sub(count, t) released = True
        AddHandler VarioUltraInputEx.OnInputChanged, handler
        SendEvent(NativeConstants.DRV_EVENT_ID.EVID_INPUT_CHANGED, 0)
        WaitFor(Function() released)
        RemoveHandler VarioUltraInputEx.OnInputChanged, handler
    End Sub

    <Fact>
    Public Sub BrailleKeysReachBrailleAndInputOnlyWhenTheyChange()
        ' The Braille display's events and the static input events all go into one queue, so their
        ' relative order is checked too.
        Dim display As New Braille("INTERNAL", "")
        ReleaseKeys()
        Dim seen As New ConcurrentQueue(Of String)
        AddHandler display.OnBrailleKeys, Sub(keys, t) seen.Enqueue("braille keys " & keys)
        AddHandler display.OnDisplayKeys, Sub(keys, t) seen.Enqueue("braille display keys " & keys)
        ' The static handlers are kept in variables so that the Finally can remove them; otherwise
        ' they would stay attached for later tests.
        Dim onBrailleKeys As VarioUltraInputEx.OnBrailleKeysEventHandler = Sub(keys, t) seen.Enqueue("input keys " & keys)
        Dim onDisplayKeys As VarioUltraInputEx.OnDisplayKeysEventHandler = Sub(keys, t) seen.Enqueue("input display keys " & keys)
        Dim onJoystick As VarioUltraInputEx.OnJoystickEventHandler = Sub(direction, t) seen.Enqueue("joystick " & direction)
        AddHandler VarioUltraInputEx.OnBrailleKeys, onBrailleKeys
        AddHandler VarioUltraInputEx.OnDisplayKeys, onDisplayKeys
        AddHandler VarioUltraInputEx.OnJoystick, onJoystick
        Try
            ' keys_0 = 5 and keys_1 = 65, twice; the joystick event marks the end.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 5 Or (65 << 8))
            ' The repeat carries the same keys, so it raises nothing, and each event below appears
            ' only once.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 5 Or (65 << 8))
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_JOYSTICK, 3)
            Assert.True(WaitFor(Function() seen.Contains("joystick 3")))

            ' From keys_0 = 5 and keys_1 = 65, the Braille key value is 261 and the display key
            ' value is 1. For each, the display's event comes before the input one, and the
            ' Braille keys come before the display keys.
            Assert.Equal(New String() {"braille keys 261", "input keys 261", "braille display keys 1", "input display keys 1", "joystick 3"}, seen.ToArray())
            ' Keys holds the raw key bytes: the two sent, then seven zeros.
            Assert.Equal(New Byte() {5, 65, 0, 0, 0, 0, 0, 0, 0}, VarioUltraInputEx.Keys)
        Finally
            RemoveHandler VarioUltraInputEx.OnBrailleKeys, onBrailleKeys
            RemoveHandler VarioUltraInputEx.OnDisplayKeys, onDisplayKeys
            RemoveHandler VarioUltraInputEx.OnJoystick, onJoystick
            display.Dispose()
            ' Releasing again leaves the keys up for the next test.
            ReleaseKeys()
        End Try
    End Sub

    <Fact>
    Public Sub SwitchAndSystemEventsReachTheirEventsAndTheSwitchState()
        Dim seen As New ConcurrentQueue(Of String)
        Dim onModeSwitch As VarioUltraInputEx.OnModeSwitchEventHandler = Sub(state, t) seen.Enqueue("mode " & state)
        Dim onLockSwitch As VarioUltraInputEx.OnLockSwitchEventHandler = Sub(state, t) seen.Enqueue("lock " & state)
        Dim onPowerKey As VarioUltraInputEx.OnPowerKeyEventHandler = Sub(state, t) seen.Enqueue("power key " & state)
        Dim onKey As VarioUltraInputEx.OnKeyEventHandler = Sub(keys, t) seen.Enqueue("system keys " & keys)
        Dim onAudio As VarioUltraInputEx.OnAudioEventHandler = Sub(flags, t) seen.Enqueue("audio " & flags.ToString())
        AddHandler VarioUltraInputEx.OnModeSwitch, onModeSwitch
        AddHandler VarioUltraInputEx.OnLockSwitch, onLockSwitch
        AddHandler VarioUltraInputEx.OnPowerKey, onPowerKey
        AddHandler VarioUltraInputEx.OnKey, onKey
        AddHandler VarioUltraInputEx.OnAudio, onAudio
        Try
            ' Mode 1 and power 1 read as True and lock 0 as False, system keys pass 12 through,
            ' and audio 8 names the headphone flag.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_MODE_SWITCH_KEY, 1)
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_LOCK_SWITCH_KEY, 0)
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_POWER_KEY, 1)
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_SYSTEM_KEYS, 12)
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_AUDIO, 8)
            Assert.True(WaitFor(Function() seen.Count = 5))

            Assert.Equal(New String() {"mode True", "lock False", "power key True", "system keys 12", "audio HEADPHONE_INSERTED"}, seen.ToArray())
            ' The switch states stay readable after their events.
            Assert.True(DeviceButtons.ModeSwitch)
            Assert.False(DeviceButtons.LockSwitch)
        Finally
            RemoveHandler VarioUltraInputEx.OnModeSwitch, onModeSwitch
            RemoveHandler VarioUltraInputEx.OnLockSwitch, onLockSwitch
            RemoveHandler VarioUltraInputEx.OnPowerKey, onPowerKey
            RemoveHandler VarioUltraInputEx.OnKey, onKey
            RemoveHandler VarioUltraInputEx.OnAudio, onAudio
        End Try
    End Sub

    <Fact>
    Public Sub KeysDebounceTimeIsKeptInItsFileAndRestoredAtTheNextStart()
        ' The value is also written to KeysDebounceTime.xml in the Personal folder, where a later
        ' program finds it.
        VarioUltraInputEx.KeysDebounceTime = 250UI
        Assert.Equal(250UI, VarioUltraInputEx.KeysDebounceTime)
        Dim file As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "KeysDebounceTime.xml")
        Assert.Contains("<keysDebounceTime>250</keysDebounceTime>", IO.File.ReadAllText(file))

        ' Only the driver forgets it; the next program restores it from the file.
        DriverAPI.SetStructVal(4114, 40UI)
        ' The new program reads 250, though the driver now holds 40.
        Assert.Equal(250UI, InNewProgram(AddressOf ReadKeysDebounceTime))

        ' Values 5001 and 9 are refused with ArgumentOutOfRangeException and leave the stored 250
        ' in place.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() VarioUltraInputEx.KeysDebounceTime = 5001UI)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() VarioUltraInputEx.KeysDebounceTime = 9UI)
        Assert.Equal(250UI, VarioUltraInputEx.KeysDebounceTime)
    End Sub

    Private Shared Sub ReadKeysDebounceTime()
        ' Hands the value back under the result key, which the test reads as InNewProgram's return
        ' value.
        AppDomain.CurrentDomain.SetData("result", VarioUltraInputEx.KeysDebounceTime)
    End Sub

    <Fact>
    Public Sub KeyMapsAreKeptAndShortOrUnknownOnesRefused()
        ' A full map has 64 entries, here 100 to 163.
        Dim map() As Integer = Enumerable.Range(100, 64).ToArray()
        KeyMapping.SetKeyMap(KeyMapping.KeyCategory.Display, map)
        Assert.Equal(map, KeyMapping.GetKeyMap(KeyMapping.KeyCategory.Display))

        ' A 10-entry map, a null map and category 2 are each refused, and none of them changes the
        ' stored map.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() KeyMapping.SetKeyMap(KeyMapping.KeyCategory.Display, New Integer(9) {}))
        Assert.Throws(Of ArgumentNullException)(Sub() KeyMapping.SetKeyMap(KeyMapping.KeyCategory.Display, Nothing))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() KeyMapping.SetKeyMap(CType(2, KeyMapping.KeyCategory), map))
        Assert.Equal(map, KeyMapping.GetKeyMap(KeyMapping.KeyCategory.Display))

        ' The thumb key mapping reads back as set.
        KeyMapping.ThumbKeyMapping = KeyMapping.ThumbKeyMap.Reversed
        Assert.Equal(KeyMapping.ThumbKeyMap.Reversed, KeyMapping.ThumbKeyMapping)
    End Sub

End Class
