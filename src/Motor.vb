' Switches a motor through the driver's MotorPower flag. Power does this directly, and Vibrate
' plays timed on/off patterns on a thread-pool thread or on the caller's thread. Each change is
' announced through VibrationChanged. Calls made off the thread that owns the hidden sync control
' go through BeginInvoke, so handlers run on that thread.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports System.Threading
Imports System.Collections.Generic

''' <summary>(loudspeaker and [sonic key]) control</summary>
Public Class Motor
    ' vibration changed
    Public Shared Event VibrationChanged(ByVal started As Boolean)

    ''' <summary>
    ''' A hidden control used only for InvokeRequired and BeginInvoke.
    ''' </summary>
    Private Shared sync As New Control()

    ''' <summary>speaker and [sonic key] power</summary>
    Public Shared Property Power() As Boolean
        Get
            Return MotorPower
        End Get
        Set(ByVal [on] As Boolean)
            ' Setting the current value does nothing and raises no event. When switching on, the
            ' event comes before the driver call; when switching off, it comes after.
            If ([on] = MotorPower) Then
                Return
            End If

            If ([on]) Then FireMarshalVibrationEvent(True)

            DriverAPI.MotorPower = [on]

            If Not [on] Then
                FireMarshalVibrationEvent(False)
            End If

        End Set
    End Property

    ''' <summary> vibrate constant time</summary>
    Public Shared Sub Vibrate(ByVal timeMS As Int32, Optional ByVal [async] As Boolean = True)
        ' One on period of timeMS, followed by a zero-length off period.
        Vibrate(New Int32() {timeMS, 0}, [async])
    End Sub

    ''' <summary> vibrate pattern</summary>
    Public Shared Sub Vibrate(ByVal pattern As Int32(), Optional ByVal [async] As Boolean = True)
        If pattern Is Nothing OrElse pattern.Length = 0 Then
            Throw New ArgumentException("pattern is nothing or has 0 length.")
        End If
        Dim list As New List(Of Int32)(pattern)
        ' Even indices are on times and odd indices are off times, in milliseconds. An odd length
        ' gets a trailing 0 off time, so {200, 100, 300} becomes {200, 100, 300, 0}. The list is a
        ' copy, so later changes to the caller's array do not reach a queued run.
        If list.Count Mod 2 <> 0 Then list.Add(0)

        If [async] Then
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf VibratePattern), list)
        Else
            ' The synchronous form blocks the caller for the sum of all times in the pattern.
            VibratePattern(list)
        End If
    End Sub

    Private Shared Sub FireVibrationEvent(ByVal started As Boolean)
        RaiseEvent VibrationChanged(started)
    End Sub

    Private Shared Sub FireMarshalVibrationEvent(ByVal started As Boolean)
        If sync.InvokeRequired Then
            sync.BeginInvoke(New Action(Of Boolean)(AddressOf FireVibrationEvent), started)
        Else
            FireVibrationEvent(started)
        End If
    End Sub

    Private Shared Sub VibratePattern(ByVal state As Object)
        Dim pattern As List(Of Int32) = TryCast(state, List(Of Int32))
        FireMarshalVibrationEvent(True)
        For i As Integer = 0 To pattern.Count - 1
            If i Mod 2 = 0 Then
                MotorPower = True
                Thread.Sleep(pattern(i))
                MotorPower = False
            Else
                Thread.Sleep(pattern(i))
            End If
        Next i
        FireMarshalVibrationEvent(False)
    End Sub

    Private Shared Property MotorPower() As Boolean
        Get
            Return DriverAPI.MotorPower
        End Get
        Set(ByVal value As Boolean)
            DriverAPI.MotorPower = value
        End Set
    End Property
End Class
