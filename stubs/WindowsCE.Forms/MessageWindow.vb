' Stand-in for Microsoft.WindowsCE.Forms.MessageWindow of the .NET Compact Framework (see README.md).
' A window is a UDP socket on 127.0.0.1 whose port number is its Hwnd, so messages posted by any
' process (this one, the native coredll stand-in, the xasrv stand-in) reach it. A file named by the
' port in WindowFolder holds the window's Text, so that FindWindow finds it by title.
'
' Datagram, little-endian: Int32 msg, Int64 wParam, Int64 lParam, Int32 payload kind, payload.
' Kind 1 is ANSI text and kind 2 a WM_COPYDATA block (Int32 dwData, then the data); the receiver
' copies either into its own memory and puts that pointer into LParam, as Windows does.
Namespace Microsoft.WindowsCE.Forms

    Public Class MessageWindow
        Implements IDisposable

        Friend Const KIND_NONE As Integer = 0
        Friend Const KIND_TEXT As Integer = 1
        Friend Const KIND_COPYDATA As Integer = 2
        Private Const HEADER_SIZE As Integer = 24

        Private Shared ReadOnly sender As New System.Net.Sockets.UdpClient()
        Private ReadOnly receiver As System.Net.Sockets.UdpClient
        Private ReadOnly context As System.Threading.SynchronizationContext
        Private ReadOnly windowFile As String
        Private windowText As String = String.Empty
        Private disposed As Boolean = False

        ''' <summary>
        ''' Messages are handled one at a time: through the synchronization context of the thread
        ''' that creates the window where it has one, else on the window's own receive thread.
        ''' </summary>
        Public Sub New()
            receiver = New System.Net.Sockets.UdpClient(New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, 0))
            ' A receive ends after a second at the most, so that the runtime can end the process.
            receiver.Client.ReceiveTimeout = 1000
            Hwnd = New IntPtr(CType(receiver.Client.LocalEndPoint, System.Net.IPEndPoint).Port)
            context = System.Threading.SynchronizationContext.Current
            System.IO.Directory.CreateDirectory(WindowFolder)
            windowFile = System.IO.Path.Combine(WindowFolder, Hwnd.ToString())
            System.IO.File.WriteAllText(windowFile, windowText)
            Dim th As New System.Threading.Thread(AddressOf ReceiveLoop)
            th.IsBackground = True
            th.Start()
        End Sub

        ''' <summary>
        ''' The folder that holds one file per window, named by its port, with its Text.
        ''' </summary>
        Friend Shared ReadOnly Property WindowFolder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "wince-windows")

        Public ReadOnly Property Hwnd As IntPtr

        Public Property Text As String
            Get
                Return windowText
            End Get
            Set(ByVal value As String)
                windowText = value
                System.IO.File.WriteAllText(windowFile, value)
            End Set
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Public Shared Sub PostMessage(ByRef message As Message)
            Post(message, KIND_NONE, Nothing)
        End Sub

        ''' <summary>
        ''' Sends one datagram to the window whose port is message.HWnd, whichever process holds it.
        ''' </summary>
        Friend Shared Sub Post(ByVal message As Message, ByVal kind As Integer, ByVal payload As Byte())
            Dim data As New System.IO.MemoryStream()
            Dim writer As New System.IO.BinaryWriter(data)
            writer.Write(message.Msg)
            writer.Write(message.WParam.ToInt64())
            writer.Write(message.LParam.ToInt64())
            writer.Write(kind)
            If payload IsNot Nothing Then writer.Write(payload)
            SyncLock sender
                sender.Send(data.ToArray(), CInt(data.Length), New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, message.HWnd.ToInt32()))
            End SyncLock
        End Sub

        Private Sub ReceiveLoop()
            Dim remote As System.Net.IPEndPoint = Nothing
            While Not disposed
                Dim data As Byte()
                Try
                    data = receiver.Receive(remote)
                Catch ex As Exception
                    Continue While
                End Try
                If data.Length >= HEADER_SIZE Then Dispatch(data)
            End While
        End Sub

        Private Sub Dispatch(ByVal data As Byte())
            Dim lParam As Long = BitConverter.ToInt64(data, 12)
            Dim block As IntPtr = IntPtr.Zero
            Dim size As Integer = data.Length - HEADER_SIZE
            Select Case BitConverter.ToInt32(data, 20)
                Case KIND_TEXT
                    block = System.Runtime.InteropServices.Marshal.AllocHGlobal(size + 1)
                    System.Runtime.InteropServices.Marshal.Copy(data, HEADER_SIZE, block, size)
                    System.Runtime.InteropServices.Marshal.WriteByte(block, size, 0)
                    lParam = block.ToInt64()
                Case KIND_COPYDATA
                    ' COPYDATASTRUCT (dwData, cbData, lpData), followed by the data it points to.
                    Dim structSize As Integer = 8 + IntPtr.Size
                    size -= 4
                    block = System.Runtime.InteropServices.Marshal.AllocHGlobal(structSize + size)
                    System.Runtime.InteropServices.Marshal.WriteInt32(block, 0, BitConverter.ToInt32(data, HEADER_SIZE))
                    System.Runtime.InteropServices.Marshal.WriteInt32(block, 4, size)
                    System.Runtime.InteropServices.Marshal.WriteIntPtr(block, 8, IntPtr.Add(block, structSize))
                    System.Runtime.InteropServices.Marshal.Copy(data, HEADER_SIZE + 4, IntPtr.Add(block, structSize), size)
                    lParam = block.ToInt64()
            End Select
            Dim m As Message = Message.Create(Hwnd, BitConverter.ToInt32(data, 0), New IntPtr(BitConverter.ToInt64(data, 4)), New IntPtr(lParam))
            Try
                If context Is Nothing Then
                    WndProc(m)
                Else
                    context.Send(Sub(state) WndProc(m), Nothing)
                End If
            Catch ex As Exception
                ' As on a message loop, a failing handler ends only its own message.
                Console.Error.WriteLine(ex)
            Finally
                If block <> IntPtr.Zero Then System.Runtime.InteropServices.Marshal.FreeHGlobal(block)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If disposed Then Return
            disposed = True
            receiver.Close()
            System.IO.File.Delete(windowFile)
        End Sub
    End Class

End Namespace
