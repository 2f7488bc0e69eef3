Imports System.Runtime.InteropServices

''' <summary>
''' The Bluetooth stack: its power, the devices that the driver's Bluetooth events name, and pairing
''' through the system's Bluetooth library (btdrt).
''' </summary>
Public Class Bluetooth

    Public Enum BT_STATE
        UNKNOWN
        STACK_UP
        STACK_DOWN
    End Enum

    Public Class BluetoothDevice
        Private _address As Long

        ''' <summary>
        ''' The stack names the devices that are in range.
        ''' </summary>
        Public Sub New(ByVal address As Long)
            _address = address
            Dim buffer As New System.Text.StringBuilder(248)
            Dim required As Integer
            If BthRemoteNameQuery(address, buffer.Capacity, required, buffer) = NativeConstants.ERROR_SUCCESS Then
                Name = buffer.ToString()
                InRange = True
            End If
        End Sub

        Public ReadOnly Property Address() As Long
            Get
                Return _address
            End Get
        End Property

        Public Property Name As String = String.Empty
        Public Property InRange As Boolean
        Public Property Trusted As Boolean
        Public Property PIN As String = String.Empty
    End Class

    <DllImport("btdrt", CharSet:=CharSet.Unicode)> _
    Private Shared Function BthPairRequest(ByRef pba As Long, ByVal cPinLength As Integer, ByVal ppin() As Byte) As Integer
    End Function
    <DllImport("btdrt", CharSet:=CharSet.Unicode)> _
    Private Shared Function BthRemoteNameQuery(ByRef pba As Long, ByVal cBuffer As Integer, ByRef pcRequired As Integer, ByVal szString As System.Text.StringBuilder) As Integer
    End Function

    Public Shared Event OnStateChanged()
    Public Shared Event OnDeviceListChanged()
    Public Shared Event OnDiscoverDevicesComplete(ByVal DevicesInRangeCnt As Integer, ByVal TrustedDevicesInRangeCnt As Integer)
    Public Shared Event OnPairingRequest(ByVal Device As BluetoothDevice)
    Public Shared Event OnPairingComplete(ByVal device As BluetoothDevice, ByVal Result As Boolean)

    Private Shared ReadOnly deviceList As New Dictionary(Of Long, BluetoothDevice)

    Shared Sub New()
        AddHandler VarioUltraInputEx.OnBTEvent, AddressOf OnBTEvent
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The stack follows the driver's Bluetooth power, which reports each change as an event.
    ''' </summary>
    Public Shared Property State() As BT_STATE
        Get
            If DriverAPI.BluetoothPower Then
                Return BT_STATE.STACK_UP
            End If
            Return BT_STATE.STACK_DOWN
        End Get
        Set(ByVal value As BT_STATE)
            DriverAPI.BluetoothPower = (value = BT_STATE.STACK_UP)
        End Set
    End Property

    Public Shared ReadOnly Property Devices() As IDictionary(Of Long, BluetoothDevice)
        Get
            Return deviceList
        End Get
    End Property

    ''' <summary>
    ''' Asks the stack to pair with the PIN; a paired device is trusted and listed.
    ''' </summary>
    Public Shared Sub PairDevice(ByVal device As BluetoothDevice, ByVal pin As String)
        Dim pinBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(pin)
        Dim result As Boolean = (BthPairRequest(device.Address, pinBytes.Length, pinBytes) = NativeConstants.ERROR_SUCCESS)
        device.PIN = pin
        device.Trusted = result
        If result Then
            SyncLock deviceList
                deviceList(device.Address) = device
            End SyncLock
            RaiseEvent OnDeviceListChanged()
        End If
        RaiseEvent OnPairingComplete(device, result)
    End Sub

    ''' <summary>
    ''' Returns the listed device with the address, listing it first when it is new.
    ''' </summary>
    Private Shared Function ListDevice(ByVal address As Long) As BluetoothDevice
        Dim device As BluetoothDevice = Nothing
        SyncLock deviceList
            If deviceList.TryGetValue(address, device) Then
                Return device
            End If
            device = New BluetoothDevice(address)
            deviceList.Add(address, device)
        End SyncLock
        RaiseEvent OnDeviceListChanged()
        Return device
    End Function

    Private Shared Sub OnBTEvent(ByVal eventId As NativeConstants.BT_EVENT_ID, ByVal btEvent As NativeStructures.BT_EVENT_UNION)
        Select Case eventId
            Case NativeConstants.BT_EVENT_ID.BTE_STACK_UP, NativeConstants.BT_EVENT_ID.BTE_STACK_DOWN
                RaiseEvent OnStateChanged()
            Case NativeConstants.BT_EVENT_ID.BTE_CONNECTION
                ListDevice(btEvent.connectEvent.bta)
            Case NativeConstants.BT_EVENT_ID.BTE_AUTHENTICATION_REQUEST
                RaiseEvent OnPairingRequest(ListDevice(btEvent.authRequestEvent.bta))
        End Select
    End Sub

End Class
