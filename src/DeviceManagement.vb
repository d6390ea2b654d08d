Imports System.Runtime.InteropServices

''' <summary>
''' SetupAPI search for device interfaces and WM_DEVICECHANGE registration.
''' </summary>
Public Class DeviceManagement

    Public Const WM_DEVICECHANGE As Int32 = &H219
    Public Const DBT_DEVICEARRIVAL As Int32 = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Int32 = &H8004
    Public Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5
    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0

    Private Const DIGCF_PRESENT As Int32 = &H2
    Private Const DIGCF_DEVICEINTERFACE As Int32 = &H10

    ' The device path follows the fixed fields, from byte 28 on.
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DEV_BROADCAST_DEVICEINTERFACE
        Public dbcc_size As Int32
        Public dbcc_devicetype As Int32
        Public dbcc_reserved As Int32
        Public dbcc_classguid As System.Guid
        Public dbcc_name As Int16
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As Int32
        Public InterfaceClassGuid As System.Guid
        Public Flags As Int32
        Public Reserved As IntPtr
    End Structure

    Public Declare Auto Function RegisterDeviceNotification Lib "user32.dll" (ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
    Private Declare Function UnregisterDeviceNotification Lib "user32.dll" (ByVal Handle As IntPtr) As Boolean
    Private Declare Auto Function SetupDiGetClassDevs Lib "setupapi.dll" (ByRef ClassGuid As System.Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    Private Declare Function SetupDiEnumDeviceInterfaces Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As System.Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    Private Declare Auto Function SetupDiGetDeviceInterfaceDetail Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    Private Declare Function SetupDiDestroyDeviceInfoList Lib "setupapi.dll" (ByVal DeviceInfoSet As IntPtr) As Boolean

    ''' <summary>
    ''' Fills DevicePathName with the paths of the present interfaces of the class MyGuid, in the
    ''' order SetupAPI lists them. Returns True if at least one was found.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal MyGuid As System.Guid, ByRef DevicePathName() As String) As Boolean

        Dim DeviceInfoSet As IntPtr = SetupDiGetClassDevs(MyGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
        Dim MyDeviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
        Dim MemberIndex As Int32 = 0

        MyDeviceInterfaceData.cbSize = Marshal.SizeOf(MyDeviceInterfaceData)

        Try
            Do While MemberIndex < DevicePathName.Length AndAlso
                SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, MyGuid, MemberIndex, MyDeviceInterfaceData)

                ' The first call only asks for the size of the detail data.
                Dim BufferSize As Int32 = 0
                SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, MyDeviceInterfaceData, IntPtr.Zero, 0, BufferSize, IntPtr.Zero)

                Dim DetailDataBuffer As IntPtr = Marshal.AllocHGlobal(BufferSize)
                Try
                    ' cbSize is the size of the fixed part of SP_DEVICE_INTERFACE_DETAIL_DATA: 8 on
                    ' 64-bit Windows, 4 plus one character on 32-bit.
                    Marshal.WriteInt32(DetailDataBuffer, If(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))
                    If SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, MyDeviceInterfaceData, DetailDataBuffer, BufferSize, BufferSize, IntPtr.Zero) Then
                        ' The path starts after cbSize.
                        DevicePathName(MemberIndex) = Marshal.PtrToStringAuto(IntPtr.Add(DetailDataBuffer, 4))
                    End If
                Finally
                    Marshal.FreeHGlobal(DetailDataBuffer)
                End Try

                MemberIndex += 1
            Loop
        Finally
            SetupDiDestroyDeviceInfoList(DeviceInfoSet)
        End Try

        Return MemberIndex > 0

    End Function

    ''' <summary>
    ''' True if the WM_DEVICECHANGE message m names the device interface at MyDevicePathName.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal MyDevicePathName As String) As Boolean

        If m.LParam = IntPtr.Zero OrElse MyDevicePathName Is Nothing Then
            Return False
        End If

        Dim DevBroadcastHeader As DEV_BROADCAST_DEVICEINTERFACE = Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_DEVICEINTERFACE))
        If DevBroadcastHeader.dbcc_devicetype <> DBT_DEVTYP_DEVICEINTERFACE Then
            Return False
        End If

        Dim DeviceNameString As String = Marshal.PtrToStringAuto(IntPtr.Add(m.LParam, Marshal.OffsetOf(GetType(DEV_BROADCAST_DEVICEINTERFACE), "dbcc_name").ToInt32))

        ' Windows may change the letter case of a device path.
        Return String.Compare(DeviceNameString, MyDevicePathName, True) = 0

    End Function

    Public Sub StopReceivingDeviceNotifications(ByVal DeviceNotificationHandle As IntPtr)

        UnregisterDeviceNotification(DeviceNotificationHandle)

    End Sub

End Class
