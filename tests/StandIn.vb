Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Drives the stand-ins from outside, as the hardware or a person would: events through the
''' driver's ioctl 4101, and the trace file (VARIO_TRACE) that the native stand-in writes.
''' </summary>
Friend Module StandIn

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RawEvent
        Dim Id As Integer
        Dim TimeStamp As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Dim Payload As Integer()
    End Structure

    ''' <summary>
    ''' Gives the driver an event whose payload is the given Int32 values.
    ''' </summary>
    Friend Sub SendEvent(ByVal id As NativeConstants.DRV_EVENT_ID, ByVal ParamArray payload As Integer())
        Dim ev As New RawEvent With {.Id = id, .TimeStamp = Environment.TickCount, .Payload = New Integer(15) {}}
        payload.CopyTo(ev.Payload, 0)
        DriverAPI.SetStructVal(4101, ev)
    End Sub

    Friend Function TraceMark() As Long
        Dim info As New FileInfo(Environment.GetEnvironmentVariable("VARIO_TRACE"))
        Return If(info.Exists, info.Length, 0)
    End Function

    ''' <summary>
    ''' The trace lines written since the mark.
    ''' </summary>
    Friend Function TraceSince(ByVal mark As Long) As String()
        Dim path As String = Environment.GetEnvironmentVariable("VARIO_TRACE")
        If Not File.Exists(path) Then Return New String() {}
        Using s As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            s.Seek(mark, SeekOrigin.Begin)
            Return New StreamReader(s, Text.Encoding.UTF8).ReadToEnd().Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Friend Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 5000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < timeoutMs
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Runs the callback where the library starts afresh, as in a new program on the same device,
    ''' and returns what it stored with AppDomain.CurrentDomain.SetData("result", ...).
    ''' </summary>
    Friend Function InNewProgram(ByVal callback As CrossAppDomainDelegate) As Object
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(StandIn).Assembly.Location)}
        Dim domain As AppDomain = AppDomain.CreateDomain("program" & Environment.TickCount, Nothing, setup)
        domain.DoCallBack(callback)
        Return domain.GetData("result")
    End Function

End Module

''' <summary>
''' The base of the test classes. The runner's thread runs no message loop, so it must not become a
''' WinForms UI thread: Motor's Control would install a synchronization context there, and the
''' library's windows made later on that thread would wait for a loop that never runs.
''' </summary>
Public MustInherit Class StandInTest
    Shared Sub New()
        Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
    End Sub
End Class
