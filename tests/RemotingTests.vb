Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Each test here talks to Remoting through a real TCP connection on loopback port 45312. The test
''' listens on that port, and Remoting.Start opens the connection to it.
''' </summary>
Public Class RemotingTests
    Inherits StandInTest

    ''' <summary>
    ''' The PC peer's side of the link: UTF-16 JSON both ways.
    ''' </summary>
    Private Class Peer
        ''' <summary>
        ''' This is the stream of the one accepted connection. It is used both for writes to the
        ''' library and for reads in Expect.
        ''' </summary>
        Private ReadOnly stream As NetworkStream
        ''' <summary>
        ''' Holds decoded text that has been read but not yet split into messages. Expect takes
        ''' messages off its front and keeps any text after a match for the next call.
        ''' </summary>
        Private received As String = String.Empty

        Public Sub New(ByVal client As TcpClient)
            stream = client.GetStream()
            ' With this timeout, a Read that gets no data within 5 s throws, so a missing answer
            ' fails the test instead of blocking it forever.
            stream.ReadTimeout = 5000
        End Sub

        Public Sub Send(ByVal text As String)
            ' Encoding.Unicode is UTF-16 little-endian, so each character is two bytes and
            ' GetBytes writes no byte order mark.
            Dim data() As Byte = Encoding.Unicode.GetBytes(text)
            stream.Write(data, 0, data.Length)
        End Sub

        Public Function CommandText(ByVal commandString As String, ByVal paramList As String) As String
            ' paramList goes in unquoted, so callers can pass "null", a JSON array, or a broken
            ' fragment such as "[" for the cut-off command case. commandString is not escaped.
            Return "{""IsPersistent"": ""false"", ""CommandString"": """ & commandString & """, ""ParamList"": " & paramList & "}"
        End Function

        Public Sub Command(ByVal commandString As String, ByVal paramList As String)
            Send(CommandText(commandString, paramList))
        End Sub

        ''' <summary>
        ''' Sends the command in two writes, the first ending inside a character.
        ''' </summary>
        Public Sub CommandInTwoWrites(ByVal commandString As String, ByVal paramList As String)
            Dim data() As Byte = Encoding.Unicode.GetBytes(CommandText(commandString, paramList))
            ' 41 is odd, so the first write is 20 whole characters plus one byte of the 21st. The
            ' receiver must hold that byte until the rest arrives.
            stream.Write(data, 0, 41)
            ' The pause makes it likely that the two writes reach the library as separate reads.
            Threading.Thread.Sleep(200)
            stream.Write(data, 41, data.Length - 41)
        End Sub

        ''' <summary>
        ''' Reads the library's messages, a JSON object each, up to the next one with this ID.
        ''' </summary>
        Public Function Expect(ByVal id As String) As String
            Dim buffer(4095) As Byte
            Do
                ' depth counts braces from the start of received, ignoring quotes. It assumes
                ' received begins with "{" and that each message's braces balance.
                Dim depth As Integer = 0
                For i As Integer = 0 To received.Length - 1
                    If received(i) = "{"c Then depth += 1
                    If received(i) = "}"c Then depth -= 1
                    ' Depth back at 0 marks the end of the first object. For example, with
                    ' received = "{a}{b", the cut comes at index 2 and "{b" stays buffered.
                    If depth = 0 Then
                        Dim message As String = received.Substring(0, i + 1)
                        received = received.Substring(i + 1)
                        ' Messages with another ID are dropped, including events that arrive
                        ' before the awaited answer. The match needs the exact form "ID":"x", with
                        ' no spaces.
                        If message.Contains("""ID"":""" & id & """") Then Return message
                        ' Leaving the loop after removing one message makes the next pass of Do
                        ' rescan the shortened text from index 0.
                        Exit For
                    End If
                Next
                ' More is read only when the first object is still open or nothing is buffered.
                ' After a dropped message with text left over, the loop rescans without reading.
                If depth > 0 OrElse received.Length = 0 Then
                    Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                    received &= Encoding.Unicode.GetString(buffer, 0, n)
                End If
            Loop
        End Function
    End Class

    ''' <summary>
    ''' Remoting's state is shared, so a single connection carries the whole sequence and the order
    ''' of the steps matters.
    ''' </summary>
    <Fact>
    Public Sub PeerRunsCommandsGetsAnswersAndEvents()
        Dim listener As New TcpListener(IPAddress.Loopback, 45312)
        listener.Start()
        Dim unknown As String = Nothing
        Dim exited As Boolean = False
        ' The handlers are kept in variables so that Finally can remove the same delegate
        ' instances.
        Dim onUnknown As Remoting.OnUnknownCommandEventHandler = Sub(command) unknown = command
        Dim onExit As Remoting.OnExitEventHandler = Sub() exited = True
        Dim early As New List(Of Integer)
        Dim onKeys As VarioUltraInputEx.OnBrailleKeysEventHandler = Sub(k, t) early.Add(k)
        AddHandler Remoting.OnUnknownCommand, onUnknown
        AddHandler Remoting.OnExit, onExit
        AddHandler VarioUltraInputEx.OnBrailleKeys, onKeys
        Try
            ' A key pressed before the peer is connected leaves the link working.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 5)
            Assert.True(WaitFor(Function() early.Contains(5)))
            ' Removed here so that later key events are not collected into early.
            RemoveHandler VarioUltraInputEx.OnBrailleKeys, onKeys
            Remoting.Start()
            ' AcceptTcpClient blocks until Remoting.Start has connected to the listener.
            Dim peer As New Peer(listener.AcceptTcpClient())
            Assert.True(WaitFor(Function() Remoting.IsConnected))

            peer.Command("DeviceInfo.get_FirmwareVersion", "null")
            Assert.Contains("""FWVersion"":""2.5.1""", peer.Expect("DeviceInfo.get_FirmwareVersion"))
            peer.Command("Bluetooth.get_State", "null")
            ' The expected value comes from the library's own Bluetooth.State, so the answer must
            ' match the current state rather than a fixed number.
            Assert.Contains("""State"":" & CInt(Bluetooth.State), peer.Expect("Bluetooth.get_State"))
            peer.Command("Battery.get_CurrentState", "null")
            Assert.Contains("""Voltage"":3850", peer.Expect("Battery.get_CurrentState"))
            ' Commands arrive whole however the writes cut them.
            peer.Send(peer.CommandText("DeviceInfo.get_OSVersion", "null") & peer.CommandText("DeviceInfo.get_DeviceType", "null"))
            Assert.Contains("""OSVersion"":", peer.Expect("DeviceInfo.get_OSVersion"))
            Assert.Contains("""DeviceType"":", peer.Expect("DeviceInfo.get_DeviceType"))
            peer.CommandInTwoWrites("DeviceInfo.get_FirmwareVersion", "null")
            Assert.Contains("""FWVersion"":""2.5.1""", peer.Expect("DeviceInfo.get_FirmwareVersion"))
            ' A command cut off holds back none of the commands after it.
            peer.Send(peer.CommandText("DeviceInfo.get_OSVersion", "[").TrimEnd("}"c))
            peer.Command("DeviceInfo.get_FirmwareVersion", "null")
            Assert.Contains("""FWVersion"":""2.5.1""", peer.Expect("DeviceInfo.get_FirmwareVersion"))
            ' The discovery lists the devices in range; the other tests expect them unlisted.
            Dim listed() As Long = Bluetooth.Devices.Keys.ToArray()
            peer.Command("Bluetooth.DiscoverDevices", "null")
            Assert.Contains("""DevicesInRangeCnt"":2", peer.Expect("Bluetooth.DiscoverDevices"))
            For Each address As Long In Bluetooth.Devices.Keys.Except(listed).ToArray()
                Bluetooth.Devices.Remove(address)
            Next

            peer.Command("Motor.Vibrate", "[false, 100, 50]")
            ' A single Motor.Vibrate command produces two events: one with Started true, then one
            ' with Started false.
            Assert.Contains("""Started"":true", peer.Expect("Motor_VibrationChanged"))
            Assert.Contains("""Started"":false", peer.Expect("Motor_VibrationChanged"))

            ' 7 Or (3 << 8) = &H307. The low byte 7 must appear as b0 and the next byte 3 as b1.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 7 Or (3 << 8))
            Dim keys As String = peer.Expect("Input_Keys")
            Assert.Contains("""b0"":7", keys)
            Assert.Contains("""b1"":3", keys)
            ' Releases the keys so that no key stays held after this step.
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_BRAILLE_KEYS, 0)
            SendEvent(NativeConstants.DRV_EVENT_ID.EVID_POWER_KEY, 1)
            Assert.Contains("""Key"":true", peer.Expect("PowerKey"))

            ' DispatchData sends any Hashtable to the peer, using the given name as the message
            ' ID.
            Remoting.DispatchData("Custom", New Hashtable From {{"Value", 42}})
            Assert.Contains("""Value"":42", peer.Expect("Custom"))

            Power.ShutDown()
            ' Shutting down reaches the peer as a Power_VibrationChanged message whose Action is
            ' the Shutdown value.
            Assert.Contains("""Action"":" & CInt(Power.SystemAction.Shutdown), peer.Expect("Power_VibrationChanged"))

            peer.Command("Nothing.ToSee", "null")
            ' An unrecognised command name is handed to OnUnknownCommand as it stands.
            Assert.True(WaitFor(Function() unknown = "Nothing.ToSee"))
            ' Sent as raw text, not as a JSON object.
            peer.Send("System Exit")
            Assert.True(WaitFor(Function() exited))
        Finally
            RemoveHandler Remoting.OnUnknownCommand, onUnknown
            RemoveHandler Remoting.OnExit, onExit
            RemoveHandler VarioUltraInputEx.OnBrailleKeys, onKeys
            Remoting.Stop()
            listener.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' In a new program: Remoting starts with no peer listening. Returns whether it ends with OnExit.
    ''' </summary>
    Private Shared Sub StartWithNoPeer()
        ' The new AppDomain has its own static state, so the setting made by StandInTest's shared
        ' constructor is made again here.
        Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        Dim exited As Boolean = False
        AddHandler Remoting.OnExit, Sub() exited = True
        Remoting.Start()
        ' The Boolean is stored with SetData so that InNewProgram can read it back from the other
        ' domain.
        AppDomain.CurrentDomain.SetData("result", WaitFor(Function() exited))
    End Sub

    ''' <summary>
    ''' In a new program: the peer accepts the connection, then closes it.
    ''' </summary>
    Private Shared Sub StartAndLoseThePeer()
        Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        Dim exited As Boolean = False
        AddHandler Remoting.OnExit, Sub() exited = True
        Dim listener As New TcpListener(IPAddress.Loopback, 45312)
        listener.Start()
        Remoting.Start()
        ' Closing right after the accept makes Remoting lose a peer that did connect, unlike
        ' StartWithNoPeer, where nothing listens at all.
        listener.AcceptTcpClient().Close()
        listener.Stop()
        AppDomain.CurrentDomain.SetData("result", WaitFor(Function() exited))
    End Sub

    <Fact>
    Public Sub LinkEndsWithOnExitWhenThePeerIsMissingOrCloses()
        ' Each case runs in a fresh AppDomain, so the link that ends there does not change the
        ' Remoting used by the other tests in this domain.
        Assert.Equal(True, InNewProgram(AddressOf StartWithNoPeer))
        Assert.Equal(True, InNewProgram(AddressOf StartAndLoseThePeer))
    End Sub

End Class
