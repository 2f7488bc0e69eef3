Imports System.Collections.Concurrent
Imports System.IO
Imports Xunit

Public Class NotificationTests
    Inherits StandInTest

    <Fact>
    Public Sub StorageCardFolderRaisesOnMediaChanged()
        Dim root As String = Environment.GetEnvironmentVariable("VARIO_ROOT")
        Dim seen As New ConcurrentQueue(Of String)
        Dim handler As VarioUltraInputEx.OnMediaChangedEventHandler = Sub(path, inserted) seen.Enqueue(path & " " & inserted)
        AddHandler VarioUltraInputEx.OnMediaChanged, handler
        Try
            ' Only the folder created second counts as a storage card. Notes raises nothing, and
            ' Stick1 is reported by its name under the root, with a leading backslash.
            Directory.CreateDirectory(Path.Combine(root, "Notes"))
            Directory.CreateDirectory(Path.Combine(root, "Stick1"))
            Assert.True(WaitFor(Function() seen.Count = 1))
            Directory.Delete(Path.Combine(root, "Stick1"))
            Directory.Delete(Path.Combine(root, "Notes"))
            Assert.True(WaitFor(Function() seen.Count = 2))
            ' The pause gives any event for Notes time to arrive before the list is checked.
            Threading.Thread.Sleep(300)

            Assert.Equal(New String() {"\Stick1 True", "\Stick1 False"}, seen.ToArray())
        Finally
            RemoveHandler VarioUltraInputEx.OnMediaChanged, handler
        End Try
    End Sub

    <Fact>
    Public Sub PortFileRaisesOnPortChange()
        ' Creating a file named COM5: in the VARIO_PORTS folder reports an arriving port, and
        ' deleting it reports a departing one, each with the port name.
        Dim port As String = Path.Combine(Environment.GetEnvironmentVariable("VARIO_PORTS"), "COM5:")
        Dim seen As New ConcurrentQueue(Of String)
        Dim handler As VarioUltraInputEx.OnPortChangeEventHandler = Sub(arrival, name) seen.Enqueue(arrival & " " & name)
        AddHandler VarioUltraInputEx.OnPortChange, handler
        Try
            File.WriteAllText(port, "")
            Assert.True(WaitFor(Function() seen.Count = 1))
            File.Delete(port)
            Assert.True(WaitFor(Function() seen.Count = 2))

            Assert.Equal(New String() {"True COM5:", "False COM5:"}, seen.ToArray())
        Finally
            RemoveHandler VarioUltraInputEx.OnPortChange, handler
        End Try
    End Sub

End Class
