Imports System.Runtime.InteropServices
Imports Xunit

Public Class BrailleTests
    Inherits StandInTest

    ''' <summary>
    ''' The empty cell of the Unicode Braille Patterns block; the trace writes a cell with dot byte
    ''' d as U+2800 + d, so 255 becomes U+28FF.
    ''' </summary>
    Private Shared ReadOnly Blank As Char = ChrW(&H2800)

    ''' <summary>
    ''' A sequential layout of one Integer and four Bytes, 8 bytes in all, which is the Size each
    ''' test gives it.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CalibrationData
        Dim Size As Integer
        Dim Value160V As Byte
        Dim Value200V As Byte
        Dim Pressure As Byte
        Dim Calibrated As Byte
    End Structure

    <Fact>
    Public Sub SetDotsOnTheInternalDisplayPutsCellsAndTextIntoTheTrace()
        Dim display As New Braille("INTERNAL", "")
        Assert.Equal(40, display.CellCount)
        Dim dots() As Byte = Enumerable.Range(1, 20).Select(Function(i) CByte(i)).ToArray()
        ' Only the trace lines written after this mark are compared.
        Dim mark As Long = TraceMark()

        ' The display has 40 cells, so of 20 dots placed from cell 30 only 10 fit (30 + 10 = 40),
        ' and SetDots returns that count.
        Assert.Equal(10, display.SetDots(dots, 30, True, False, "hello"))

        ' The synchronous trace line holds every cell: 30 blanks, then dots 1 to 10, then a space
        ' and the text.
        Dim cells As String = New String(Blank, 30) & String.Concat(dots.Take(10).Select(Function(d) ChrW(&H2800 + d)))
        Assert.Equal({"braille sync: " & cells & " hello"}, TraceSince(mark))
        display.Dispose()
    End Sub

    <Fact>
    Public Sub UpdateDotsAsyncAndDisplayPowerReachTheDevice()
        Dim display As New Braille("INTERNAL", "")
        Dim mark As Long = TraceMark()

        display.SetDots(New Byte() {255}, 0, False)
        Assert.Empty(TraceSince(mark))
        display.UpdateDots(True)
        display.DisplayPower = False

        Assert.Equal({"braille async: " & ChrW(&H28FF) & New String(Blank, 39) & " ", "display: off"}, TraceSince(mark))
        display.Dispose()
    End Sub

    <Fact>
    Public Sub ClearDisplayBlanksTheDisplay()
        Dim display As New Braille("INTERNAL", "")
        display.SetDots(New Byte() {1, 2, 3}, 0, True, False, "abc")
        Dim mark As Long = TraceMark()

        display.ClearDisplay()

        Assert.Equal({"braille sync: " & New String(Blank, 40) & " "}, TraceSince(mark))
        display.Dispose()
    End Sub

    <Fact>
    Public Sub DisplaysOtherThanTheInternalOneSendNothing()
        Dim mark As Long = TraceMark()
        For Each display As Braille In {New Braille(), New Braille("USB", "COM1:")}
            display.SetDots(New Byte() {1}, 0, True, False, "x")
            display.ClearDisplay()
            display.DisplayPower = True
        Next
        Assert.Empty(TraceSince(mark))
    End Sub

    <Fact>
    Public Sub CellCountFollowsTheModel()
        Dim model As String = Environment.GetEnvironmentVariable("VARIO_MODEL")
        Environment.SetEnvironmentVariable("VARIO_MODEL", "32")
        Try
            Assert.Equal(32, InNewProgram(AddressOf OpenInternalDisplay))
        Finally
            Environment.SetEnvironmentVariable("VARIO_MODEL", model)
        End Try
    End Sub

    Private Shared Sub OpenInternalDisplay()
        AppDomain.CurrentDomain.SetData("result", New Braille("INTERNAL", "").CellCount)
    End Sub

    <Fact>
    Public Sub DotPressureMapsRawValuesToPercentWithTheCalibration()
        ' With the Calibrated byte left at 0, IsCalibrated is false, and the percent still reads
        ' 50.
        DriverAPI.SetStructVal(794, New CalibrationData With {.Size = 8, .Value160V = 200, .Value200V = 100})
        Dim display As New Braille("INTERNAL", "")
        Assert.False(display.IsCalibrated)
        Assert.Equal(50, display.DotPressurePercent)

        ' A Calibrated byte of 202 makes the newly opened display report itself calibrated and
        ' expose the stored values.
        DriverAPI.SetStructVal(794, New CalibrationData With {.Size = 8, .Value160V = 200, .Value200V = 100, .Calibrated = 202})
        display = New Braille("INTERNAL", "")
        Assert.True(display.IsCalibrated)
        Assert.Equal(200, display.DotPressureCalibrationData.ValueFor160V)
        ' Raw 150 lies halfway between the 160 V point 200 (0 percent) and the 200 V point 100
        ' (100 percent), so it reads as 50.
        DriverAPI.SetStructVal(1035, 150)
        Assert.Equal(50, display.DotPressurePercent)
        display.DotPressurePercent = 25
        Assert.Equal(25, display.DotPressurePercent)

        ' Raw values beyond the calibration points are clamped to them, and so are percentages.
        DriverAPI.SetStructVal(1035, 250)
        Assert.Equal(0, display.DotPressurePercent)
        DriverAPI.SetStructVal(1035, 20)
        Assert.Equal(100, display.DotPressurePercent)
        display.DotPressurePercent = -10
        Assert.Equal(0, display.DotPressurePercent)
        display.Dispose()
    End Sub

End Class
