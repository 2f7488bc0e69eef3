Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports Xunit

Public Class ClockTests
    Inherits StandInTest

    ''' <summary>
    ''' Changes the system time zone directly, past Clock, so the test can show what RestoreTimeZone
    ''' undoes.
    ''' </summary>
    <DllImport("coredll")>
    Private Shared Function SetTimeZoneInformation(ByVal tzi() As Byte) As Boolean
    End Function

    <Fact>
    Public Sub LocalTimeIsSetAndReadBack()
        Dim target As New Date(2031, 5, 17, 10, 30, 0)
        Clock.LocalTime = target
        Try
            ' The clock keeps running after it is set, so any reading within one second of the
            ' target counts. The Finally puts the clock back to the host's time.
            Assert.InRange(Clock.LocalTime, target, target.AddSeconds(1))
        Finally
            Clock.LocalTime = Date.Now
        End Try
    End Sub

    <Fact>
    Public Sub AlarmIsRaisedOnceAtItsTimeAndNeverOnceCancelled()
        ' Starts from the host's time, so the due time taken from Date.Now matches the clock that
        ' raises the alarm.
        Clock.LocalTime = Date.Now
        Dim seen As New ConcurrentQueue(Of Date)
        Dim handler As Clock.OnAlarmEventHandler = Sub(time) seen.Enqueue(time)
        AddHandler Clock.OnAlarm, handler
        Try
            Dim due As Date = Date.Now.AddSeconds(2)
            Clock.AlarmTime = due
            Assert.True(WaitFor(Function() seen.Count = 1, 5000))
            ' The extra second shows that the alarm is not raised twice. The time handed to the
            ' handler must not be before the due time.
            Threading.Thread.Sleep(1000)
            Assert.Single(seen)
            Assert.True(seen.First() >= due)

            Clock.AlarmTime = Date.Now.AddSeconds(1)
            ' Cancelled before its second comes, the alarm raises nothing in the next two seconds.
            Clock.CancelAlarm()
            Threading.Thread.Sleep(2000)
            Assert.Single(seen)
        Finally
            Clock.CancelAlarm()
            RemoveHandler Clock.OnAlarm, handler
        End Try
    End Sub

    <Fact>
    Public Sub TimeZoneMovesLocalTimeKeepsUtcAndIsRestored()
        Dim first As TimeZoneInformation = Clock.TimeZones.First()
        ' The two zones must differ in Bias. If first has 0 and other has -60, local time moves
        ' forward by 0 - (-60) = 60 minutes.
        Dim other As TimeZoneInformation = Clock.TimeZones.First(Function(zone) zone.Bias <> first.Bias)
        Clock.TimeZone = first
        Dim firstLocal As Date = Clock.LocalTime
        Clock.TimeZone = other
        Dim otherLocal As Date = Clock.LocalTime

        ' UTC = local time + Bias, and UTC stays.
        Assert.InRange((otherLocal - firstLocal).TotalMinutes, first.Bias - other.Bias - 0.1, first.Bias - other.Bias + 0.1)
        Assert.Equal(other.StandardName, Clock.TimeZone.StandardName)
        Dim saved As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "TimeZone.bin")
        ' Setting TimeZone also stores the zone's bytes in TimeZone.bin in the Personal folder.
        Assert.Equal(other.ToByteArray(), File.ReadAllBytes(saved))

        ' Another program applies a zone; RestoreTimeZone brings back the saved one.
        SetTimeZoneInformation(first.ToByteArray())
        Clock.RestoreTimeZone()
        Assert.Equal(other.StandardName, Clock.TimeZone.StandardName)
        ' The local time then matches the earlier reading, allowing up to a minute of elapsed test
        ' time.
        Assert.InRange((Clock.LocalTime - otherLocal).TotalMinutes, -0.1, 1)
    End Sub

    <Fact>
    Public Sub DatesAreWrittenAndReadInTheGivenCulture()
        Dim d As New Date(2024, 3, 9, 14, 5, 0)
        ' The same date is written in each culture's own date and time pattern and read back from
        ' the en-US form.
        Assert.Equal("3/9/2024 2:05 PM", Clock.DateToString("en-US", d))
        Assert.Equal(d, Clock.StringToDate("en-US", "3/9/2024 2:05 PM"))
        Assert.Equal("09.03.2024 14:05", Clock.DateToString("de-DE", d))
    End Sub

End Class
