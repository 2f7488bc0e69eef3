' Stand-in for Microsoft.WindowsCE.Forms.Message of the .NET Compact Framework (see README.md).
Namespace Microsoft.WindowsCE.Forms

    ''' <summary>
    ''' A window message as MessageWindow.WndProc receives it and PostMessage sends it.
    ''' </summary>
    Public Structure Message
        Public Property HWnd As IntPtr
        Public Property Msg As Integer
        Public Property WParam As IntPtr
        Public Property LParam As IntPtr
        Public Property Result As IntPtr

        Public Shared Function Create(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Message
            Dim m As New Message
            m.HWnd = hWnd
            m.Msg = msg
            m.WParam = wparam
            m.LParam = lparam
            Return m
        End Function
    End Structure

End Namespace
