''' <summary>
''' Finds the device paths present for a device interface class, and registers a window to be told
''' when devices of that class arrive or leave. FindDeviceFromGuid builds a SetupAPI device list and
''' walks its interfaces by index. For each one it reads the detail into an unmanaged buffer and
''' collects the path string, then destroys the list. RegisterForDeviceNotifications passes a
''' broadcast filter that names the class GUID, and the handle it returns is the one to give
''' StopReceivingDeviceNotifications later.
''' </summary>
Public Class modHIDDeviceManagement
    Private Const DIGCF_PRESENT As Integer = 2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0

    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Integer
        Public InterfaceClassGuid As Guid
        Public Flags As Integer
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' Filter header for RegisterDeviceNotification. dbcc_name leaves room for only one character,
    ''' and a filter by class leaves it empty.
    ''' </summary>
    Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size, dbcc_devicetype, dbcc_reserved As Integer
        Public dbcc_classguid As Guid
        Public dbcc_name As Short
    End Structure

    Private Declare Auto Function SetupDiGetClassDevs Lib "setupapi.dll" (ByRef ClassGuid As Guid, Enumerator As IntPtr, hwndParent As IntPtr, Flags As Integer) As IntPtr
    Private Declare Auto Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (DeviceInfoSet As IntPtr, DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    Private Declare Auto Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" (DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, DeviceInterfaceDetailData As IntPtr, DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, DeviceInfoData As IntPtr) As Boolean
    Private Declare Auto Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (DeviceInfoSet As IntPtr) As Boolean
    Private Declare Auto Function RegisterDeviceNotification Lib "user32.dll" (hRecipient As IntPtr, NotificationFilter As IntPtr, Flags As Integer) As IntPtr
    Private Declare Auto Function UnregisterDeviceNotification Lib "user32.dll" (Handle As IntPtr) As Boolean

    Public Function FindDeviceFromGuid(myGuid As Guid, ByRef devicePathName() As String) As Boolean
        Dim paths As New List(Of String)
        ' Only devices that are present now and expose this interface class are listed, not every
        ' installed one.
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Dim interfaceData As New SP_DEVICE_INTERFACE_DATA
        ' Enumeration needs cbSize set to the marshalled size of the structure before the first
        ' call.
        interfaceData.cbSize = Marshal.SizeOf(interfaceData)
        Dim memberIndex As Integer = 0
        ' The index rises by one on each pass. The loop ends the first time enumeration returns
        ' False, which includes the index passing the last interface.
        Do While SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, interfaceData)
            Dim size As Integer
            ' This first call has no buffer and only puts into size the byte count the detail
            ' structure needs. It returns False by design, so its result is not tested.
            SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, IntPtr.Zero, 0, size, IntPtr.Zero)
            Dim detail As IntPtr = Marshal.AllocHGlobal(size)
            ' cbSize of SP_DEVICE_INTERFACE_DETAIL_DATA: 8 on 64-bit, 4 plus one character on 32-bit.
            Marshal.WriteInt32(detail, If(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))
            If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, interfaceData, detail, size, size, IntPtr.Zero) Then
                ' The path string begins after the four-byte cbSize field, so the pointer is moved
                ' 4 bytes past the start of the buffer.
                paths.Add(Marshal.PtrToStringAuto(New IntPtr(detail.ToInt64() + 4)))
            End If
            ' Each buffer is freed inside the loop, whether or not the detail call succeeded.
            Marshal.FreeHGlobal(detail)
            memberIndex += 1
        Loop
        SetupDiDestroyDeviceInfoList(deviceInfoSet)
        ' With no match the caller gets an empty array and False.
        devicePathName = paths.ToArray()
        Return paths.Count > 0
    End Function

    Public Function RegisterForDeviceNotifications(devicePathName As String, formHandle As IntPtr, classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim filter As New DEV_BROADCAST_DEVICEINTERFACE
        filter.dbcc_size = Marshal.SizeOf(filter)
        filter.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        filter.dbcc_classguid = classGuid
        ' The filter is copied into unmanaged memory because the declaration takes a raw pointer.
        Dim buffer As IntPtr = Marshal.AllocHGlobal(filter.dbcc_size)
        Marshal.StructureToPtr(filter, buffer, False)
        deviceNotificationHandle = RegisterDeviceNotification(formHandle, buffer, DEVICE_NOTIFY_WINDOW_HANDLE)
        Marshal.FreeHGlobal(buffer)
        ' A zero handle means the registration failed.
        Return deviceNotificationHandle <> IntPtr.Zero
    End Function

    Public Sub StopReceivingDeviceNotifications(deviceNotificationHandle As IntPtr)
        UnregisterDeviceNotification(deviceNotificationHandle)
    End Sub
End Class
