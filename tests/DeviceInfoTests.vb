Imports Xunit

Public Class DeviceInfoTests
    Inherits StandInTest

    ''' <summary>
    ''' The identity that the test command (test.sh) gives the stand-in through its settings.
    ''' </summary>
    <Fact>
    Public Sub DeviceInfoReadsTheIdentityOfTheStandInsSettings()
        ' Each value is the one the run's settings give. The byte arrays are compared whole, so
        ' their length counts as well as their contents.
        Assert.Equal(DeviceInfo.ProntoDeviceTypes.VARIOULTRA40, DeviceInfo.DeviceType)
        Assert.Equal("1.3", DeviceInfo.BootloaderVersion)
        Assert.Equal("4.3.2.1", DeviceInfo.DriverVersion)
        Assert.Equal("2.5.1", DeviceInfo.FirmwareVersion)
        Assert.Equal("7.1.2", DeviceInfo.OSVersion)
        Assert.Equal(&HBADF00D, DeviceInfo.OSCRC)
        Assert.Equal(5, DeviceInfo.HardwareRevisionModule)
        Assert.Equal(6, DeviceInfo.HardwareRevisionMainboard)
        Assert.Equal(DeviceInfo.ControllerType.ATMEL, DeviceInfo.PeripheralControllerType)
        Assert.Equal(New Byte() {&HA1, &HA2, &HA3, &HA4, &HA5, &HA6, &HA7, &HA8}, DeviceInfo.CpuId)
        Assert.Equal(New Byte() {&HC1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, &HCF}, DeviceInfo.BootSDCId)
        ' The Bluetooth address is read as an eight-byte array, zero padding included.
        Assert.Equal(New Byte() {0, &H1E, &HC0, &H11, &H22, &H33, 0, 0}, DeviceInfo.BTMac)
        ' The serial number bytes are ASCII text and are compared as a string.
        Assert.Equal("VU40TEST", Text.Encoding.ASCII.GetString(DeviceInfo.DeviceSerialNumber))
        ' The PCB serial number is reported without its eighth byte.
        Assert.Equal("PCB4711", Text.Encoding.ASCII.GetString(DeviceInfo.PCBSerialNumber))
    End Sub

End Class
