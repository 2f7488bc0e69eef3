Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports Xunit

''' <summary>
''' These tests start the display mode on one channel and check what KeySim and HidSimulation send,
''' through events and through the native trace file.
''' </summary>
Public Class SimulationTests
    Inherits StandInTest

    ''' <summary>
    ''' BRLDISP_MODE_DEV_MAP: a channel and the Bluetooth address mapped to it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DeviceMap
        ''' <summary>
        ''' With sequential layout, the two Int32 fields take 8 bytes and Address sits at offset 8,
        ''' for 16 bytes in all.
        ''' </summary>
        Dim Channel As Integer
        Dim SwapChannels As Integer
        Dim Address As Long
    End Structure

    ''' <summary>
    ''' The raw value 4 serves both as the mapped channel and as the event payload, and it appears
    ''' as "4" in the event text.
    ''' </summary>
    Private Const BluetoothChannel As BrailleDisplayMode.Channels = CType(4, BrailleDisplayMode.Channels)

    ''' <summary>
    ''' Only BluetoothChannel is enabled, with no protocols and no braille keys. Running is polled
    ''' because it can become true after Start returns.
    ''' </summary>
    Private Shared Sub StartDisplayMode()
        BrailleDisplayMode.Start(BrailleDisplayMode.Protocol.None, BrailleDisplayMode.Protocol.None, BrailleDisplayMode.Protocol.None, BluetoothChannel, BrailleDisplayMode.BrailleKeys.None)
        Assert.True(WaitFor(Function() BrailleDisplayMode.Running))
    End Sub

    Private Shared Sub StopDisplayMode()
        BrailleDisplayMode.Stop()
        Assert.True(WaitFor(Function() Not BrailleDisplayMode.Running))
    End Sub

    <Fact>
    Public Sub DisplayModeFollowsTheDriverAndNamesTheChannelsDevice()
        ' A ConcurrentQueue is used because the handlers may run on threads other than the test's.
        Dim seen As New ConcurrentQueue(Of String)
        Dim onStarted As BrailleDisplayMode.StartedEventHandler = Sub(channel, name) seen.Enqueue("started " & channel & " " & name)
        Dim onStopped As BrailleDisplayMode.StoppedEventHandler = Sub() seen.Enqueue("stopped")
        Dim onConnection As BrailleDisplayMode.ConnectionChangedEventHandler = Sub(channel, connected, name) seen.Enqueue("connected " & channel & " " & connected & " " & name)
        AddHandler BrailleDisplayMode.Started, onStarted
        AddHandler BrailleDisplayMode.Stopped, onStopped
        AddHandler BrailleDisplayMode.ConnectionChanged, onConnection
        Try
            ' The mapping is set before the start. The test expects the events for channel 4 to
            ' name the device at this address "Phone".
            DriverAPI.SetStructVal(2310, New DeviceMap With {.Channel = BluetoothChannel, .Address = &H1122334455L})
            StartDisplayMode()
            ' A host connects on the channel.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRL_EMU, NativeConstants.BRLDISP_MODE_EVID.BRLDISP_MODE_CH_CONNECTED, 0, BluetoothChannel)
            ' 2 is the Started event plus the ConnectionChanged event.
            Assert.True(WaitFor(Function() seen.Count = 2))
            StopDisplayMode()
            Assert.True(WaitFor(Function() seen.Count = 3))

            ' The order is checked too: Started, then the connection with True, then Stopped.
            Assert.Equal(New String() {"started 4 Phone", "connected 4 True Phone", "stopped"}, seen.ToArray())
        Finally
            RemoveHandler BrailleDisplayMode.Started, onStarted
            RemoveHandler BrailleDisplayMode.Stopped, onStopped
            RemoveHandler BrailleDisplayMode.ConnectionChanged, onConnection
        End Try
    End Sub

    <Fact>
    Public Sub KeySimSendsItsKeysOnlyWhileTheDisplayModeRuns()
        Dim seen As New ConcurrentQueue(Of String)
        Dim keys As New ConcurrentQueue(Of Integer)
        Dim onBegin As KeySim.SimulationIsBeginEventHandler = Sub() seen.Enqueue("begin")
        Dim onProgress As KeySim.ProgressEventHandler = Sub(percent) seen.Enqueue("progress " & percent)
        Dim onDone As KeySim.SimulationIsDoneEventHandler = Sub() seen.Enqueue("done")
        Dim onKeys As VarioUltraInputEx.OnBrailleKeysEventHandler = Sub(k, t) keys.Enqueue(k)
        AddHandler KeySim.SimulationIsBegin, onBegin
        AddHandler KeySim.Progress, onProgress
        AddHandler KeySim.SimulationIsDone, onDone
        AddHandler VarioUltraInputEx.OnBrailleKeys, onKeys
        Try
            ' Begun while the display mode is stopped, so after 300 ms no events (not even
            ' "begin") and no keys are expected.
            KeySim.Instance.SimulationBegin(New UInteger() {9, 0})
            Threading.Thread.Sleep(300)
            Assert.Empty(seen)

            StartDisplayMode()
            ' TraceMark records the trace file's length so that only lines written by this run are
            ' compared.
            Dim mark As Long = TraceMark()
            KeySim.Instance.SimulationBegin(New UInteger() {9, 0, 3})
            Assert.True(WaitFor(Function() seen.Contains("done") AndAlso keys.Count = 3))
            StopDisplayMode()

            Assert.Equal("begin", seen.First())
            Assert.Equal("done", seen.Last())
            Assert.Contains("progress 100", seen)
            Assert.Equal(New Integer() {9, 0, 3}, keys.ToArray())
            ' The trace writes each key as eight hex digits, in the same order as the events.
            Assert.Equal(New String() {"keys: 00000009", "keys: 00000000", "keys: 00000003"}, TraceSince(mark).Where(Function(l) l.StartsWith("keys")))

            ' A run begun while a stopped one still waits between its keys sends all of its own keys,
            ' and none of the stopped run's.
            StartDisplayMode()
            ' The second argument sets the wait between keys, long enough for the stop to land
            ' during a wait.
            KeySim.Instance.SimulationBegin(New UInteger() {9, 0, 7, 0}, 300)
            ' 5 = the three keys of the first run plus 9 and 0 of this one, so this run is stopped
            ' while it waits before 7.
            Assert.True(WaitFor(Function() keys.Count = 5))
            KeySim.Instance.SimulationStop()
            KeySim.Instance.SimulationBegin(New UInteger() {5, 0, 6}, 500)
            ' At least 8 keys means all three of the new run's keys have arrived. Not running
            ' means no late keys are still to come.
            Assert.True(WaitFor(Function() Not KeySim.Instance.IsSimulationRunning AndAlso keys.Count >= 8))
            StopDisplayMode()
            ' The stopped run's 7 and its final 0 must never appear. Its 9, 0 are followed
            ' directly by 5, 0, 6.
            Assert.Equal(New Integer() {9, 0, 3, 9, 0, 5, 0, 6}, keys.ToArray())
        Finally
            RemoveHandler KeySim.SimulationIsBegin, onBegin
            RemoveHandler KeySim.Progress, onProgress
            RemoveHandler KeySim.SimulationIsDone, onDone
            RemoveHandler VarioUltraInputEx.OnBrailleKeys, onKeys
            ' Releases the keys so that none stays held for later tests.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 0)
        End Try
    End Sub

    <Fact>
    Public Sub HidSimulationSendsItsReportsOverAConnectionThatItCloses()
        Dim simulation As HidSimulation = HidSimulation.Instance
        Dim seen As New ConcurrentQueue(Of String)
        Dim onBegin As HidSimulation.SimulationIsBeginEventHandler = Sub() seen.Enqueue("begin")
        Dim onProgress As HidSimulation.ProgressEventHandler = Sub(percent) seen.Enqueue("progress " & percent)
        Dim onDone As HidSimulation.SimulationIsDoneEventHandler = Sub() seen.Enqueue("done")
        Dim onStatus As HidSimulation.SimulationStatusEventHandler = Sub(id, text) seen.Enqueue("status " & text)
        AddHandler simulation.SimulationIsBegin, onBegin
        AddHandler simulation.Progress, onProgress
        AddHandler simulation.SimulationIsDone, onDone
        AddHandler simulation.SimulationStatus, onStatus
        Try
            StartDisplayMode()
            Dim mark As Long = TraceMark()
            ' A key press and its release, with a 7-byte report between them that is skipped.
            simulation.SimulationBegin(New List(Of Byte()) From {New Byte() {0, 0, 4, 0, 0, 0, 0, 0}, New Byte(6) {}, New Byte(7) {}}, 10)
            Assert.True(WaitFor(Function() seen.Contains("done") AndAlso seen.Contains("status CONNECTING")))
            StopDisplayMode()

            ' The status comes through the input window, in no set order with the simulation's own.
            Dim own As String() = seen.Where(Function(e) Not e.StartsWith("status")).ToArray()
            Assert.Equal("begin", own.First())
            Assert.Equal("done", own.Last())
            ' 67 matches two of three reports done: 200 / 3 = 66.7, rounded.
            Assert.Contains("progress 67", own)
            ' The trace shows a connect, only the two 8-byte reports in hex, and then a
            ' disconnect, so the connection is closed by the simulation itself.
            Assert.Equal(New String() {"hid: connect", "hid report: 00 00 04 00 00 00 00 00", "hid report: 00 00 00 00 00 00 00 00", "hid: disconnect"},
                         TraceSince(mark).Where(Function(l) l.StartsWith("hid")))
            Assert.False(simulation.IsSimulationRunning)
        Finally
            RemoveHandler simulation.SimulationIsBegin, onBegin
            RemoveHandler simulation.Progress, onProgress
            RemoveHandler simulation.SimulationIsDone, onDone
            RemoveHandler simulation.SimulationStatus, onStatus
        End Try
    End Sub

End Class
