' Stand-in for the device's MP3 player server, xasrv (see README.md). Mp3PlayerEx starts it with its
' window's handle and "0"; it opens a window whose Text is its command line, takes the player's
' commands and posts back to that handle the notifications that Mp3PlayerEx handles, computed from
' the file's first MP3 frame header and its size and from the player's state and position: a time
' code each second while it plays, and Stopped at the end of the file. It plays no sound.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms

Module Program
    Private ReadOnly quit As New Threading.ManualResetEvent(False)

    Sub Main(ByVal args() As String)
        Using window As New PlayerWindow(New IntPtr(Long.Parse(args(0))))
            window.Text = String.Join(" ", args)
            quit.WaitOne()
        End Using
    End Sub

    Private Class PlayerWindow
        Inherits MessageWindow

        Private Const WM_SETTEXT As Integer = &HC
        Private Const WM_QUIT As Integer = &H12
        Private Const WM_COPYDATA As Integer = &H4A
        Private Const WM_TIMER As Integer = &H113
        Private Const UM_PAUSE As Integer = &H8001
        Private Const UM_RESUME As Integer = &H8002
        Private Const UM_STOP As Integer = &H8003
        Private Const UM_SEEK As Integer = &H8004
        Private Const UM_SET_VOL As Integer = &H8005
        Private Const UM_SET_BAL As Integer = &H8007
        Private Const XA_TIME_CODE As Integer = &H8015
        Private Const XA_STATE_CHANGED As Integer = &H8016
        Private Const XA_VOLUME As Integer = &H8018
        Private Const XA_BALANCE As Integer = &H8019
        Private Const XA_ERROR As Integer = &H801A
        Private Const PLAYING As Integer = 0
        Private Const PAUSED As Integer = 1
        Private Const STOPPED As Integer = 2
        Private Const NOTHING_LOADED As Integer = -1
        Private Const CANNOT_START_PLAYBACK As Integer = 0

        ' Layer III bit rates in kbit/s by index, for MPEG 1 and for MPEG 2 and 2.5.
        Private Shared ReadOnly Mpeg1Rates() As Integer = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}
        Private Shared ReadOnly Mpeg2Rates() As Integer = {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}
        Private Shared ReadOnly SampleRates() As Integer = {44100, 48000, 32000}

        Private ReadOnly client As IntPtr
        Private ReadOnly clock As Threading.Timer
        Private state As Integer = NOTHING_LOADED
        Private duration As Integer
        Private position As Integer

        ''' <summary>
        ''' While it plays, each second is a WM_TIMER to this window, handled in turn with the commands.
        ''' </summary>
        Public Sub New(ByVal client As IntPtr)
            Me.client = client
            clock = New Threading.Timer(Sub(s) MessageWindow.PostMessage(Message.Create(Hwnd, WM_TIMER, IntPtr.Zero, IntPtr.Zero)), Nothing, Threading.Timeout.Infinite, 1000)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                Case WM_SETTEXT
                    Play(Marshal.PtrToStringAnsi(m.LParam))
                Case UM_PAUSE
                    If state = PLAYING Then SetState(PAUSED)
                Case UM_RESUME
                    If state = PAUSED Then SetState(PLAYING)
                Case UM_STOP
                    If state <> NOTHING_LOADED Then SetState(STOPPED)
                Case UM_SEEK
                    If state <> NOTHING_LOADED Then
                        position = Math.Max(0, Math.Min(m.WParam.ToInt32(), duration))
                        Notify(XA_TIME_CODE, position, position * 1000)
                    End If
                Case WM_TIMER
                    If state = PLAYING Then
                        If position < duration Then
                            position += 1
                            Notify(XA_TIME_CODE, position, position * 1000)
                        End If
                        If position >= duration Then SetState(STOPPED)
                    End If
                Case UM_SET_VOL
                    Notify(XA_VOLUME, m.WParam.ToInt32())
                Case UM_SET_BAL
                    Notify(XA_BALANCE, m.WParam.ToInt32())
                Case WM_QUIT
                    clock.Dispose()
                    quit.Set()
            End Select
        End Sub

        ''' <summary>
        ''' The clock runs while the player plays; a stop takes the position back to the start.
        ''' </summary>
        Private Sub SetState(ByVal value As Integer)
            state = value
            If value = STOPPED Then position = 0
            clock.Change(If(value = PLAYING, 1000, Threading.Timeout.Infinite), 1000)
            Notify(XA_STATE_CHANGED, value)
        End Sub

        Private Sub Notify(ByVal msg As Integer, ByVal wParam As Integer, Optional ByVal lParam As Integer = 0)
            MessageWindow.PostMessage(Message.Create(client, msg, New IntPtr(wParam), New IntPtr(lParam)))
        End Sub

        ''' <summary>
        ''' Sends the Info block (duration in seconds, bit rate in kbit/s, channels, frequency in Hz)
        ''' as WM_COPYDATA, then plays from the start; a missing file or one that is no MP3 is an error.
        ''' </summary>
        Private Sub Play(ByVal file As String)
            Dim info() As Integer = ReadInfo(file)
            If info Is Nothing Then
                Notify(XA_ERROR, CANNOT_START_PLAYBACK)
                Return
            End If
            duration = info(0)
            position = 0
            Dim block(19) As Byte
            For i As Integer = 0 To 3
                BitConverter.GetBytes(info(i)).CopyTo(block, 4 + 4 * i)
            Next
            MessageWindow.Post(Message.Create(client, WM_COPYDATA, Hwnd, IntPtr.Zero), MessageWindow.KIND_COPYDATA, block)
            SetState(PLAYING)
        End Sub

        ''' <summary>
        ''' Finds the first MPEG Layer III frame header, after an ID3v2 tag if there is one.
        ''' </summary>
        Private Shared Function ReadInfo(ByVal file As String) As Integer()
            If Not IO.File.Exists(file) Then Return Nothing
            Dim data() As Byte = IO.File.ReadAllBytes(file)
            Dim pos As Integer = 0
            If data.Length >= 10 AndAlso data(0) = AscW("I"c) AndAlso data(1) = AscW("D"c) AndAlso data(2) = AscW("3"c) Then
                pos = 10 + ((data(6) And &H7F) << 21 Or (data(7) And &H7F) << 14 Or (data(8) And &H7F) << 7 Or (data(9) And &H7F))
            End If
            While pos + 4 <= data.Length
                Dim version As Integer = (data(pos + 1) >> 3) And 3
                Dim layer As Integer = (data(pos + 1) >> 1) And 3
                Dim rateIndex As Integer = data(pos + 2) >> 4
                Dim frequencyIndex As Integer = (data(pos + 2) >> 2) And 3
                If data(pos) = &HFF AndAlso (data(pos + 1) And &HE0) = &HE0 AndAlso version <> 1 AndAlso layer = 1 _
                        AndAlso rateIndex > 0 AndAlso rateIndex < 15 AndAlso frequencyIndex < 3 Then
                    Dim bitrate As Integer = If(version = 3, Mpeg1Rates(rateIndex), Mpeg2Rates(rateIndex))
                    Dim frequency As Integer = SampleRates(frequencyIndex) \ If(version = 3, 1, If(version = 2, 2, 4))
                    Dim channels As Integer = If((data(pos + 3) >> 6) = 3, 1, 2)
                    Return New Integer() {CInt((data.Length - pos) * 8L \ (bitrate * 1000L)), bitrate, channels, frequency}
                End If
                pos += 1
            End While
            Return Nothing
        End Function
    End Class
End Module
