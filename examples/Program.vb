' A short example of VarioLib: writes a line to the internal braille display, prints the device's
' identity and vibrates once.
Module Program
    Sub Main()
        Dim display As New VarioLib.Braille("INTERNAL", "")
        ' "hello" in braille: h (dots 1 2 5), e (1 5), l (1 2 3), l, o (1 3 5); bit n - 1 is dot n.
        Dim dots() As Byte = {&H13, &H11, &H7, &H7, &H15}
        display.SetDots(dots, 0, True, False, "hello")

        Console.WriteLine("Device:   {0}, {1} cells", VarioLib.DeviceInfo.DeviceType, display.CellCount)
        Console.WriteLine("Firmware: {0}", VarioLib.DeviceInfo.FirmwareVersion)
        Console.WriteLine("OS:       {0}", VarioLib.DeviceInfo.OSVersion)

        VarioLib.Motor.Vibrate(200, False)
        display.Dispose()
    End Sub
End Module
