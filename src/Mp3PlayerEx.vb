' Controls an external player server process through window messages. The constructor starts the
' server with this message window's handle on its command line, then waits for a dialog window
' titled with that same command line. Commands are then sent or posted to that window, and the
' server's notifications come back to WndProc, which turns them into events. Most commands do
' nothing while no server window handle is held. Dispose or the finalizer posts WM_QUIT to end the
' server.
Option Strict On
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Imports System.Runtime.InteropServices
Public Class Mp3PlayerEx
    Inherits MessageWindow
    Implements IDisposable

    ''' <summary>
    ''' A min/max pair. The constructor sets both ranges to 0 through 100, and the Volume and
    ''' Balance setters do not clamp to them.
    ''' </summary>
    Public Class Range

        Public Sub New(ByVal nMin As Integer, ByVal nMax As Integer)
            Me.nMin = nMin
            Me.nMax = nMax
        End Sub

        Public nMin As Integer
        Public nMax As Integer
    End Class

    ''' <summary>
    ''' Cast directly from the server's wParam, so the order (0 Playing, 1 Paused, 2 Stopped) must
    ''' match what the server sends.
    ''' </summary>
    Public Enum PlayerState
        Playing
        Paused
        Stopped
    End Enum

    Public Enum PlayerError
        CannotStartPlayback
    End Enum

    ''' <summary>
    ''' Notification codes that the server posts to this window, from WM_APP + &amp;H15 to WM_APP +
    ''' &amp;H1A.
    ''' </summary>
    Private Enum XAMsg
        TimeCode = &H8015
        StateChanged = &H8016
        Info = &H8017
        Volume = &H8018
        Balance = &H8019
        [Error] = &H801A
    End Enum

    ''' <summary>
    ''' Filled from the WM_COPYDATA payload by Marshal.PtrToStructure, so the field order and sizes
    ''' must match the server's record.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Class Info
        Public nDuration As Integer
        Public nBitrate As Integer
        Public nChannels As Integer
        Public nFrequency As Integer
    End Class

    ''' <summary>
    ''' The layout of the block whose address arrives in the lParam of WM_COPYDATA.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Class COPYDATASTRUCT
        Public dwData As Integer
        Public cbData As Integer
        Public lpData As IntPtr
    End Class

    Public Declare Ansi Function FindWindow Lib "coredll" ( _
      ByVal ClassName As String, _
      ByVal WindowName As String) As IntPtr

    ''' <summary>
    ''' Takes lParam as a string, so Play can pass the file path with WM_SETTEXT.
    ''' </summary>
    Public Declare Ansi Function SendMsg Lib "coredll" Alias "SendMessage" ( _
      ByVal hWnd As IntPtr, ByVal nMsg As Integer, _
      ByVal wParam As Integer, _
      ByVal lParam As String) As IntPtr

    Public Declare Ansi Sub PostMsg Lib "coredll" Alias "PostMessage" ( _
      ByVal hWnd As IntPtr, ByVal nMsg As Integer, _
      ByVal wParam As Integer, ByVal lParam As Integer)

    Public Event OnStateChanged(ByVal nState As PlayerState)
    Public Event OnTimeCode(ByVal nSecs As Integer, ByVal nTime As Integer)
    Public Event OnVolumeChanged(ByVal nVolume As Integer)
    Public Event OnBalanceChanged(ByVal nBalance As Integer)
    Public Event OnInfoAvailable(ByVal oInfo As Info)
    Public Event OnPlayerError(ByVal err As PlayerError)

    Public Const WM_APP As Integer = &H8000
    Public Const WM_CLOSE As Integer = &H10
    Public Const WM_QUIT As Integer = &H12
    Public Const WM_SETTEXT As Integer = &HC

    Const sXaSrvPath As String = "\varioultra\xasrv.exe"
    Const EQ_BANDS As Integer = 10

    Const UM_PAUSE As Integer = WM_APP + 1
    Const UM_RESUME As Integer = WM_APP + 2
    Const UM_STOP As Integer = WM_APP + 3
    Const UM_SEEK As Integer = WM_APP + 4
    Const UM_SET_VOL As Integer = WM_APP + 5
    Const UM_GET_VOL As Integer = WM_APP + 6
    Const UM_SET_BAL As Integer = WM_APP + 7
    Const UM_GET_BAL As Integer = WM_APP + 8
    Const UM_TOGG_EQ As Integer = WM_APP + 9
    Const UM_SET_EQ_BAND As Integer = WM_APP + 10
    Const UM_SET_RATE As Integer = WM_APP + 110
    Const UM_GET_RATE As Integer = WM_APP + 111

    Public Const WM_COPYDATA As Integer = &H4A

    Private pSrvHnd As IntPtr
    Private oVolRange As Range
    Private oBalRange As Range
    Private nVolume As Integer
    Private nBalance As Integer
    Private bEqEnabled As Boolean

    Public Sub New()
        ' The window handle in decimal plus " 0", for example "4660 0" for handle &H1234. It
        ' serves both as the server's arguments and as the window title searched for below.
        Dim srvCmdLine As String = Me.Hwnd.ToInt64().ToString() & " 0"

        Dim srv As Process = Process.Start(sXaSrvPath, srvCmdLine)
        Thread.Sleep(100) ' Sleep a little so the process can create the window.

        Me.pSrvHnd = IntPtr.Zero
        ' Polls up to 500 times at 10 ms each, so after the first 100 ms pause the server has
        ' about five seconds to show its window.
        For i As Integer = 1 To 500
            Me.pSrvHnd = Mp3PlayerEx.FindWindow("Dialog", srvCmdLine)
            If (Me.pSrvHnd <> IntPtr.Zero) Then
                Exit For
            End If
            Thread.Sleep(10)
        Next i

        If Me.pSrvHnd = IntPtr.Zero Then
            ' A server that shows no window is not left running.
            If Not srv.HasExited Then srv.Kill()
            srv.Dispose()
            Throw New Exception("XASrv window not found!")
        End If
        ' Disposing the Process object only releases the local handle to it; the server keeps
        ' running.
        srv.Dispose()

        Me.oVolRange = New Range(0, 100)
        Me.oBalRange = New Range(0, 100)

        ' These setters post the starting EQ, volume and balance to the server that was just
        ' found.
        Eq = False
        Volume = 100
        Balance = 50
    End Sub

    ''' <summary>
    ''' Also what IDisposable.Dispose, and so a Using block, calls.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            PostMsg(Me.pSrvHnd, WM_QUIT, 0, 0)
        End If

        MyBase.Dispose()
        ' Skips the finalizer, which would otherwise post WM_QUIT a second time.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs on the finalizer thread, which does not own the window: it only tells the server to
    ''' quit, and leaves the window to the base class.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            PostMsg(Me.pSrvHnd, WM_QUIT, 0, 0)
        End If
        MyBase.Finalize()
    End Sub

    Public Sub Play(ByVal sFile As String)
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            ' Sent, not posted, so the call returns only after the server's window has handled the
            ' path. The other commands post and return at once.
            SendMsg(pSrvHnd, WM_SETTEXT, 0, sFile)
        End If
    End Sub

    Public Sub Pause()
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            PostMsg(pSrvHnd, UM_PAUSE, 0, 0)
        End If
    End Sub

    Public Sub [Resume]()
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            PostMsg(pSrvHnd, UM_RESUME, 0, 0)
        End If
    End Sub

    Public Sub [Stop]()
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            PostMsg(pSrvHnd, UM_STOP, 0, 0)
        End If
    End Sub

    Public Sub SeekToTime(ByVal nSec As Integer)
        If (Me.pSrvHnd <> IntPtr.Zero) Then
            ' The target position, in seconds, travels in wParam.
            PostMsg(pSrvHnd, UM_SEEK, nSec, 0)
        End If
    End Sub

    Public Sub SetEqBands(ByVal arBands() As Integer)
        ' A Static local keeps its values between calls for this instance. It starts at all zeros,
        ' so a band first set to 0 is never posted. Declared with upper bound EQ_BANDS, it has 11
        ' slots, and the loop uses the first 10.
        Static arSavedBands(EQ_BANDS) As Integer
        Dim i As Integer = 0

        For i = 0 To EQ_BANDS - 1
            ' Only changed bands are posted, with the band index in wParam and the level in
            ' lParam. arBands needs at least 10 elements.
            If arSavedBands(i) <> arBands(i) Then
                arSavedBands(i) = arBands(i)

                If (Me.pSrvHnd = IntPtr.Zero) Then
                    Exit For
                End If
                PostMsg(pSrvHnd, UM_SET_EQ_BAND, i, arSavedBands(i))
            End If
        Next i
    End Sub

    Public ReadOnly Property VolumeRange() As Range
        Get
            Return Me.oVolRange
        End Get
    End Property

    Public ReadOnly Property BalanceRange() As Range
        Get
            Return Me.oBalRange
        End Get
    End Property

    Public Property Volume() As Integer
        Get
            ' Returns the last value set here; WndProc does not update it from the server's volume
            ' notifications.
            Return nVolume
        End Get

        Set(ByVal Value As Integer)
            Me.nVolume = Value

            If (Me.pSrvHnd <> IntPtr.Zero) Then
                PostMsg(pSrvHnd, UM_SET_VOL, Value, 0)
            End If
        End Set
    End Property

    Public Property Balance() As Integer
        Get
            Return nBalance
        End Get

        Set(ByVal Value As Integer)
            Me.nBalance = Value

            If (Me.pSrvHnd <> IntPtr.Zero) Then
                PostMsg(pSrvHnd, UM_SET_BAL, Value, 0)
            End If
        End Set
    End Property

    Public Property Eq() As Boolean
        Get
            Return Me.bEqEnabled
        End Get

        Set(ByVal Value As Boolean)
            Me.bEqEnabled = Value
            Dim nVal As Integer = 0
            ' EQ on is posted as wParam 1, and off as 0.
            If Value Then
                nVal = 1
            Else
                nVal = 0
            End If
            If (Me.pSrvHnd <> IntPtr.Zero) Then
                PostMsg(pSrvHnd, UM_TOGG_EQ, nVal, 0)
            End If
        End Set
    End Property
    ''' <summary>In-development property. Vario doesn't support synchronized playback 
    ''' with original sound speed.</summary>
    Public Property Rate() As Integer
        Get
        End Get
        Set(ByVal Value As Integer)
            PostMsg(Me.pSrvHnd, UM_SET_RATE, Value, 0)
        End Set
    End Property
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Select Case m.Msg
            ' The error, state, volume and balance values arrive in wParam; TimeCode also passes
            ' lParam as its second argument.
            Case XAMsg.Error
                RaiseEvent OnPlayerError(CType(m.WParam.ToInt32(), PlayerError))

            Case XAMsg.StateChanged
                RaiseEvent OnStateChanged(CType(m.WParam.ToInt32(), PlayerState))

            Case XAMsg.TimeCode
                RaiseEvent OnTimeCode(m.WParam.ToInt32(), m.LParam.ToInt32())

            Case XAMsg.Volume
                RaiseEvent OnVolumeChanged(m.WParam.ToInt32())

            Case XAMsg.Balance
                RaiseEvent OnBalanceChanged(m.WParam.ToInt32())

            Case WM_COPYDATA
                ' lParam points at a COPYDATASTRUCT whose lpData points at the Info record. Both
                ' are copied into managed objects here because the pointers are valid only while
                ' this message is being handled.
                Dim oData As New COPYDATASTRUCT()
                Dim oInfo As New Info()

                Marshal.PtrToStructure(m.LParam, oData)
                Marshal.PtrToStructure(oData.lpData, oInfo)
                RaiseEvent OnInfoAvailable(oInfo)
                ' A nonzero result tells the sender that the data was handled.
                m.Result = New IntPtr(1)

        End Select

        ' Every message, handled or not, also goes to the base window procedure.
        MyBase.WndProc(m)
    End Sub

End Class
