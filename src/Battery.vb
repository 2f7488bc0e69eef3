''' <summary>
''' The battery's state as the driver reports it.
''' </summary>
Public Class Battery

    ''' <summary>
    ''' The battery flags that the driver's power events carry.
    ''' </summary>
    <Flags()> Public Enum BatteryFlags As Integer
        ''' <summary>
        ''' Zero is the value with no flag set, so a flags value tests as None only when no bit is
        ''' on.
        ''' </summary>
        None = 0
    End Enum

    ''' <summary>
    ''' A snapshot of a single driver reading: the constructor sets every property and nothing
    ''' changes them afterwards, so fresh values need a new read of CurrentState.
    ''' </summary>
    Public Class BatteryState
        ''' <summary>
        ''' Several fields take new names: Capacity becomes TotalCapacity, Charge becomes
        ''' EnergyAvailable, LifePercent becomes EnergyAvailablePercent and Calibrated becomes
        ''' CalibrationStatus.
        ''' </summary>
        Friend Sub New(ByVal params As NativeStructures.BATTERY_PARAMS)
            Current = params.Current
            AverageCurrent = params.AverageCurrent
            TotalCapacity = params.Capacity
            EnergyAvailable = params.Charge
            Voltage = params.Voltage
            EnergyAvailablePercent = params.LifePercent
            ACConnected = params.ACConnected
            Charging = params.Charging
            BatteryEmpty = params.BatteryEmpty
            CalibrationStatus = params.Calibrated
            ActualCharge = params.ActualCharge
            ActualCapacity = params.ActualCapacity
        End Sub

        Public ReadOnly Property Current As Integer
        Public ReadOnly Property AverageCurrent As Integer
        Public ReadOnly Property TotalCapacity As Integer
        Public ReadOnly Property EnergyAvailable As Integer
        Public ReadOnly Property Voltage As Integer
        Public ReadOnly Property EnergyAvailablePercent As Integer
        Public ReadOnly Property ACConnected As Boolean
        Public ReadOnly Property Charging As Boolean
        Public ReadOnly Property BatteryEmpty As Boolean
        Public ReadOnly Property CalibrationStatus As Boolean
        Public ReadOnly Property ActualCharge As Integer
        Public ReadOnly Property ActualCapacity As Integer
    End Class

    ''' <summary>
    ''' Battery has only shared members, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each read asks the driver again and builds a new snapshot, so two reads can differ and a
    ''' kept BatteryState grows stale.
    ''' </summary>
    Public Shared ReadOnly Property CurrentState() As BatteryState
        Get
            Return New BatteryState(DriverAPI.BatteryParameters)
        End Get
    End Property

End Class
