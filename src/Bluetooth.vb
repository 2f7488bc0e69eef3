Imports System.Runtime.InteropServices

''' <summary>
''' The Bluetooth stack: its power, the devices that the driver's Bluetooth events name or an inquiry
''' finds, and pairing through the system's Bluetooth library (btdrt).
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
    Private Shared Function BthPerformInquiry(ByVal LAP As Integer, ByVal length As Byte, ByVal num_responses As Byte, ByVal cBuffer As Integer, ByRef pcDiscoveredDevices As Integer, <Out()> ByVal InquiryList() As NativeStructures.BTHINQUIRYRESULT) As Integer
    End Function
    <DllImport("btdrt", CharSet:=CharSet.Unicode)> _
    Private Shared Function BthRemoteNameQuery(ByRef pba As Long, ByVal cBuffer As Integer, ByRef pcRequired As Integer, ByVal szString As System.Text.StringBuilder) As Integer
    End Function

    Public Shared Event OnStateChanged()
    Public Shared Event OnDeviceListChanged()
    Public Shared Event OnDiscoverDevicesComplete(ByVal DevicesInRangeCnt As Integer, ByVal TrustedDevicesInRangeCnt As Integer)
    Public Shared Event OnPairingRequest(ByVal Device As BluetoothDevice)
    Public Shared Event OnPairingComplete(ByVal device As BluetoothDevice, ByVal Result As Boolean)

    ' The general inquiry access code, and an inquiry of 10 x 1.28 s that finds up to 32 devices.
    Private Const BT_ADDR_GIAC As Integer = &H9E8B33
    Private Const INQUIRY_LENGTH As Byte = 10
    Private Const MAX_RESPONSES As Byte = 32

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
    ''' Asks the stack for the devices in range and lists them; OnDiscoverDevicesComplete tells how
    ''' many were found and how many of those are trusted. The inquiry runs on a thread-pool thread.
    ''' </summary>
    Public Shared Sub DiscoverDevices()
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf Discover))
    End Sub

    Private Shared Sub Discover(ByVal state As Object)
        Dim results(MAX_RESPONSES - 1) As NativeStructures.BTHINQUIRYRESULT
        Dim found As Integer = 0
        Dim trusted As Integer = 0
        If BthPerformInquiry(BT_ADDR_GIAC, INQUIRY_LENGTH, MAX_RESPONSES, results.Length, found, results) <> NativeConstants.ERROR_SUCCESS Then
            found = 0
        End If
        For i As Integer = 0 To found - 1
            Dim device As BluetoothDevice = ListDevice(results(i).ba)
            device.InRange = True
            If device.Trusted Then
                trusted += 1
            End If
        Next
        RaiseEvent OnDiscoverDevicesComplete(found, trusted)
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
