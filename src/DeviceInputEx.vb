' Wraps a DeviceInput and a hidden message window so that device events reach subscribers on the
' window's thread. Driver events arriving on the reader thread are queued and announced with a
' posted private message, except system notifications, which are raised at once on the reader
' thread. The window also decodes port arrival and removal broadcasts into OnPortChange, and shell
' file-change notifications for folders whose names match "Stick" under the root into the shared
' OnMediaChanged. The constructor registers for those shell notifications and Dispose releases the
' device input, the registration and the window, in that order.
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices

Friend Class DeviceInputEx
    Inherits MessageWindow

#Region "messages"
    ''' <summary>
    ''' Private message id, only meaningful to this window.
    ''' </summary>
    Const UM_EVENT_AVAILABLE As Integer = 32769
#End Region


    ''' <summary>
    ''' WithEvents creates the DeviceInput, and so starts its reader thread, as soon as this object
    ''' is constructed; its events arrive in inp_OnDeviceEvent.
    ''' </summary>
    WithEvents inp As New DeviceInput
    Private disposed As Boolean = False
    ''' <summary>
    ''' Filled on the reader thread and emptied on the window thread, always under SyncLock; one
    ''' message is posted per enqueued event, so each UM_EVENT_AVAILABLE dequeues exactly one event,
    ''' in arrival order.
    ''' </summary>
    Private evt_queue As New Queue(Of DeviceEvent)

#Region "events"

    Public Event OnDeviceEvent(ByVal DevEvent As DeviceEvent)
    Public Event OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String)
    ''' <summary>
    ''' Shared, so subscribers attach to the class rather than to an instance.
    ''' </summary>
    Public Shared Event OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean)

#End Region

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg

            Case UM_EVENT_AVAILABLE
                Dim DevEvent As DeviceEvent = Nothing
                SyncLock evt_queue
                    DevEvent = evt_queue.Dequeue
                End SyncLock
                If DevEvent IsNot Nothing Then
                    RaiseEvent OnDeviceEvent(DevEvent)
                End If
            Case NativeConstants.WM_DEVICECHANGE
                Dim evt As Integer = m.WParam.ToInt32
                Select Case evt
                    Case NativeConstants.DBT_DEVICEARRIVAL, NativeConstants.DBT_DEVICEREMOVECOMPLETE
                        ' Any exception while reading the broadcast is swallowed, so a
                        ' notification that cannot be read is ignored; device types other than a
                        ' port are ignored as well.
                        Try
                            ' Only a port, the device type read at offset 4, is reported; its name
                            ' is a UTF-16 string starting at byte 12.
                            Dim deviceType As Integer = Marshal.ReadInt32(m.LParam, 4)
                            Select Case deviceType
                                Case NativeConstants.DBT_DEVTYP_PORT
                                    Dim pDevName As New IntPtr(m.LParam.ToInt64 + 12)
                                    Dim DevName As String = Marshal.PtrToStringUni(pDevName)
                                    If evt = NativeConstants.DBT_DEVICEARRIVAL Then
                                        RaiseEvent OnPortChange(True, DevName)
                                    Else
                                        RaiseEvent OnPortChange(False, DevName)
                                    End If

                            End Select

                        Catch ex As Exception
                        End Try

                End Select


            Case NativeConstants.WM_FILECHANGEINFO
                If m.LParam <> IntPtr.Zero Then
                    Try
                        ' The pattern is not anchored and allows zero digits, so "Stick",
                        ' "Stick12" and "USBStick2" all match.
                        Dim stickRegex As New System.Text.RegularExpressions.Regex("Stick[0-9]*")
                        Dim notify As NativeStructures.FILECHANGENOTIFY = Marshal.PtrToStructure(m.LParam, GetType(NativeStructures.FILECHANGENOTIFY))
                        ' SHCNE_MKDIR is tested first, so a notification with both bits set is
                        ' reported only as inserted.
                        If (notify.fci.wEventId And NativeConstants.SHCNE_MKDIR) = NativeConstants.SHCNE_MKDIR Then

                            Dim pItem1 As New IntPtr(notify.fci.dwItem1)
                            Dim Item1 As String = Marshal.PtrToStringUni(pItem1)
                            If stickRegex.Match(Item1).Success Then
                                ' A backslash is prepended to the item name, for example "Stick1"
                                ' becomes "\Stick1".
                                Dim Path As String = "\" & Item1
                                RaiseEvent OnMediaChanged(Path, True)
                            End If
                        ElseIf (notify.fci.wEventId And NativeConstants.SHCNE_DELETE) = NativeConstants.SHCNE_DELETE Then

                            Dim pItem1 As New IntPtr(notify.fci.dwItem1)
                            Dim Item1 As String = Marshal.PtrToStringUni(pItem1)
                            If stickRegex.Match(Item1).Success Then
                                Dim Path As String = "\" & Item1
                                RaiseEvent OnMediaChanged(Path, False)
                            End If
                        End If


                    Catch ex As Exception

                    Finally
                        ' Runs whether or not parsing threw, so the notification memory is
                        ' released for every non-zero LParam.
                        NativeMethods.SHChangeNotifyFree(m.LParam)
                    End Try

                End If
            ' Only messages not handled above reach the base window procedure.
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub


    Private Sub inp_OnDeviceEvent(ByVal DevEvent As DeviceEvent) Handles inp.OnDeviceEvent
        ' One Message value reused across calls; HWnd and Msg are set again before every post.
        Static msg As Message
        ' System notifications skip the queue and are raised synchronously on the reader thread;
        ' all other events reach subscribers later on the window thread.
        If DevEvent.Id = NativeConstants.DRV_EVENT_ID.EVID_SYSTEM_NOTIFICATION Then
            RaiseEvent OnDeviceEvent(DevEvent)
            Exit Sub
        End If
        msg.HWnd = Me.Hwnd
        msg.Msg = UM_EVENT_AVAILABLE
        ' The event is enqueued before the message is posted, so it is already present when
        ' WndProc dequeues.
        SyncLock evt_queue
            evt_queue.Enqueue(DevEvent)
        End SyncLock
        MessageWindow.PostMessage(msg)
    End Sub

    Public Sub New()
        Dim scne As New NativeStructures.SHCHANGENOTIFYENTRY()
        ' Matches the bits tested in WndProc; not recursive, so only changes directly under the
        ' root are reported.
        scne.dwEventMask = NativeConstants.SHCNE_MKDIR Or NativeConstants.SHCNE_DELETE
        scne.fRecursive = 0
        scne.pszWatchDir = "\"
        ' Makes the shell send WM_FILECHANGEINFO to this window.
        NativeMethods.SHChangeNotifyRegister(Me.Hwnd, scne)
    End Sub

    ''' <summary>
    ''' Device input is stopped first so no further messages are posted, then the shell registration
    ''' is removed, and only then is the window destroyed.
    ''' </summary>
    Public Sub Dispose()
        If Not disposed Then
            inp.Dispose()
            NativeMethods.SHChangeNotifyDeregister(Me.Hwnd)
            MyBase.Dispose()
            disposed = True
        End If
    End Sub
End Class
