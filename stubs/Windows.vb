' Stands in for the Windows functions that the program calls: hid.dll, setupapi.dll, the
' device notifications of user32.dll, and kernel32's CreateFile and AllocConsole. Two HID
' interfaces are present: another device first, then the program's own device.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports Project.DeviceManagement

''' <summary>
''' Tracks device info sets, open handles and notification registrations in dictionaries keyed by
''' numbers from NewHandle, each guarded by SyncLock. SetupDiGetClassDevs captures the present
''' devices, enumeration keeps the member index in Reserved, and the detail call reads it back to
''' write that device's path. CreateFile maps the path to the device's pseudo-terminal and records
''' the handle, so the HidD_ calls can find the device. NotifyDeviceChange posts WM_DEVICECHANGE to
''' each registered window's thread.
''' </summary>
Public Module Windows

    Private Const HIDP_STATUS_SUCCESS As Int32 = &H110000
    Private Const INVALID_HANDLE_VALUE As Int32 = -1

    ' GUID_DEVINTERFACE_HID
    Public ReadOnly HidGuid As New Guid("4d1e55b2-f16f-11cf-88cb-001111000030")

    Public OtherDevice As Device
    Public ProjectDevice As Device
    Private Devices As Device()

    ' Device info sets, open file handles and notification registrations, by handle value.
    Private ReadOnly DeviceInfoSets As New Dictionary(Of IntPtr, List(Of Device))
    Private ReadOnly OpenHandles As New Dictionary(Of IntPtr, Device)
    Public ReadOnly Registrations As New Dictionary(Of IntPtr, IntPtr)
    Private NextHandle As Int32 = 0

    Friend Sub PlugInDevices()
        OtherDevice = New Device(&H46D, &HC52B, &H1200, "Other Maker", "Receiver", "OTHER01")
        ProjectDevice = New Device(&H1234, &H1, &H102, "Project Maker", "Project Device", "SN0001")
        Devices = {OtherDevice, ProjectDevice}
    End Sub

    ' With HIDSTANDIN_UNPLUGGED=1 the program's device counts as not plugged in.
    Private Function IsPresent(ByVal Device As Device) As Boolean
        Return Device.Plugged AndAlso Not (Device Is ProjectDevice AndAlso Environment.GetEnvironmentVariable("HIDSTANDIN_UNPLUGGED") = "1")
    End Function

    Private Function NewHandle() As IntPtr
        Return New IntPtr(Threading.Interlocked.Increment(NextHandle))
    End Function

    ' Strings reach the program as Mono reads CharSet.Auto on Linux: UTF-8, ending in a zero.
    Private Function WriteString(ByVal Text As String, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Text & vbNullChar)
        If Bytes.Length > BufferLength Then Return False
        Marshal.Copy(Bytes, 0, Buffer, Bytes.Length)
        Return True
    End Function

    Private Function FindOpenDevice(ByVal Handle As IntPtr) As Device
        Dim Device As Device = Nothing
        SyncLock OpenHandles
            OpenHandles.TryGetValue(Handle, Device)
        End SyncLock
        Return Device
    End Function

    ' ***************** hid.dll ************************

    Private Sub HidD_GetHidGuid(ByVal HidGuidPointer As IntPtr)
        Marshal.StructureToPtr(HidGuid, HidGuidPointer, False)
    End Sub

    ' HIDD_ATTRIBUTES: Size, then VendorID, ProductID and VersionNumber from byte 4.
    Private Function HidD_GetAttributes(ByVal Handle As IntPtr, ByVal Attributes As IntPtr) As Boolean
        Dim Device As Device = FindOpenDevice(Handle)
        If Device Is Nothing Then Return False
        Dim Fields As Byte() = {Device.VendorID, Device.ProductID, Device.VersionNumber}.SelectMany(AddressOf BitConverter.GetBytes).ToArray
        Marshal.Copy(Fields, 0, IntPtr.Add(Attributes, 4), Fields.Length)
        Return True
    End Function

    Private Function HidD_GetManufacturerString(ByVal Handle As IntPtr, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
        Dim Device As Device = FindOpenDevice(Handle)
        Return Device IsNot Nothing AndAlso WriteString(Device.Manufacturer, Buffer, BufferLength)
    End Function

    Private Function HidD_GetProductString(ByVal Handle As IntPtr, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
        Dim Device As Device = FindOpenDevice(Handle)
        Return Device IsNot Nothing AndAlso WriteString(Device.Product, Buffer, BufferLength)
    End Function

    Private Function HidD_GetSerialNumberString(ByVal Handle As IntPtr, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
        Dim Device As Device = FindOpenDevice(Handle)
        Return Device IsNot Nothing AndAlso WriteString(Device.Serial, Buffer, BufferLength)
    End Function

    ' The preparsed data holds the index of its device.
    Private Function HidD_GetPreparsedData(ByVal Handle As IntPtr, ByVal PreparsedData As IntPtr) As Boolean
        Dim Device As Device = FindOpenDevice(Handle)
        If Device Is Nothing Then Return False
        Dim Data As IntPtr = Marshal.AllocHGlobal(4)
        Marshal.WriteInt32(Data, Array.IndexOf(Devices, Device))
        Marshal.WriteIntPtr(PreparsedData, Data)
        Return True
    End Function

    Private Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
        Marshal.FreeHGlobal(PreparsedData)
        Return True
    End Function

    ' HIDP_CAPS: Usage, UsagePage, InputReportByteLength, OutputReportByteLength, then the rest.
    Private Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByVal Capabilities As IntPtr) As Int32
        Dim Device As Device = Devices(Marshal.ReadInt32(PreparsedData))
        ' Usage 1, usage page FF00, no Feature reports and all-zero counts are fixed here for both
        ' devices, unlike Windows, which takes them from the device's report descriptor.
        Marshal.Copy(New Byte(63) {}, 0, Capabilities, 64)
        Marshal.WriteInt16(Capabilities, 0, 1)
        Marshal.WriteInt16(Capabilities, 2, &HFF00S)
        Marshal.WriteInt16(Capabilities, 4, Device.ReportLength)
        Marshal.WriteInt16(Capabilities, 6, Device.ReportLength)
        Return HIDP_STATUS_SUCCESS
    End Function

    Private Function HidD_FlushQueue(ByVal Handle As IntPtr) As Boolean
        Dim Device As Device = FindOpenDevice(Handle)
        If Device Is Nothing Then Return False
        Device.Flush()
        Return True
    End Function

    ' ***************** setupapi.dll ************************

    Private Function SetupDiGetClassDevs(ByVal ClassGuid As IntPtr, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
        ' Enumerator, hwndParent and Flags are ignored: the set always lists only present devices,
        ' as if DIGCF_PRESENT were given.
        Dim Handle As IntPtr = NewHandle()
        Dim Present As New List(Of Device)
        If CType(Marshal.PtrToStructure(ClassGuid, GetType(Guid)), Guid) = HidGuid Then
            Present.AddRange(Devices.Where(AddressOf IsPresent))
        End If
        SyncLock DeviceInfoSets
            DeviceInfoSets(Handle) = Present
        End SyncLock
        Return Handle
    End Function

    ' SP_DEVICE_INTERFACE_DATA: cbSize, InterfaceClassGuid, Flags, then Reserved at byte 24, which
    ' keeps the member index for SetupDiGetDeviceInterfaceDetail.
    Private Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByVal InterfaceClassGuid As IntPtr, ByVal MemberIndex As Int32, ByVal DeviceInterfaceData As IntPtr) As Boolean
        SyncLock DeviceInfoSets
            ' An unknown set handle throws here rather than returning False, and cbSize is not
            ' checked, unlike Windows, which fails the call when cbSize is wrong.
            If MemberIndex >= DeviceInfoSets(DeviceInfoSet).Count Then Return False
        End SyncLock
        Marshal.StructureToPtr(HidGuid, IntPtr.Add(DeviceInterfaceData, 4), False)
        Marshal.WriteInt32(DeviceInterfaceData, 20, 1)
        Marshal.WriteIntPtr(DeviceInterfaceData, 24, New IntPtr(MemberIndex))
        Return True
    End Function

    ' SP_DEVICE_INTERFACE_DETAIL_DATA: cbSize, then the device path.
    Private Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInterfaceData As IntPtr, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByVal RequiredSize As IntPtr, ByVal DeviceInfoData As IntPtr) As Boolean
        Dim Device As Device
        SyncLock DeviceInfoSets
            Device = DeviceInfoSets(DeviceInfoSet)(Marshal.ReadIntPtr(DeviceInterfaceData, 24).ToInt32)
        End SyncLock
        ' The cbSize the caller wrote into the detail buffer is not checked, unlike Windows, which
        ' fails the call when it is wrong.
        Dim Length As Int32 = 4 + Encoding.UTF8.GetByteCount(Device.Path) + 1
        If RequiredSize <> IntPtr.Zero Then Marshal.WriteInt32(RequiredSize, Length)
        Return DeviceInterfaceDetailData <> IntPtr.Zero AndAlso WriteString(Device.Path, IntPtr.Add(DeviceInterfaceDetailData, 4), DeviceInterfaceDetailDataSize - 4)
    End Function

    Private Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
        SyncLock DeviceInfoSets
            Return DeviceInfoSets.Remove(DeviceInfoSet)
        End SyncLock
    End Function

    ' ***************** user32.dll ************************

    Private Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
        ' The filter and flags are ignored, so every registered window gets every notification,
        ' unlike Windows, which sends only those that match the filter's interface class.
        Dim Handle As IntPtr = NewHandle()
        SyncLock Registrations
            Registrations(Handle) = hRecipient
        End SyncLock
        Return Handle
    End Function

    Private Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
        SyncLock Registrations
            Return Registrations.Remove(Handle)
        End SyncLock
    End Function

    ''' <summary>
    ''' Sends WM_DEVICECHANGE for Device to every registered window, on the window's own thread.
    ''' </summary>
    Public Sub NotifyDeviceChange(ByVal EventType As Int32, ByVal Device As Device)
        Dim Windows As IntPtr()
        SyncLock Registrations
            Windows = Registrations.Values.ToArray
        End SyncLock
        For Each Window As IntPtr In Windows
            Dim Recipient As Control = Control.FromHandle(Window)
            Try
                Recipient.BeginInvoke(New Action(Sub() SendDeviceChange(Recipient, EventType, Device)))
            Catch ex As Exception
                ' The window is being closed.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Calls the window's WndProc with WM_DEVICECHANGE, its LParam pointing at a
    ''' DEV_BROADCAST_DEVICEINTERFACE that names Device's path from byte 28 on.
    ''' </summary>
    Public Sub SendDeviceChange(ByVal Recipient As Control, ByVal EventType As Int32, ByVal Device As Device)
        Dim Name As Byte() = Encoding.UTF8.GetBytes(Device.Path & vbNullChar)
        Dim Broadcast As IntPtr = Marshal.AllocHGlobal(28 + Name.Length)
        Try
            Marshal.WriteInt32(Broadcast, 0, 28 + Name.Length)
            Marshal.WriteInt32(Broadcast, 4, DBT_DEVTYP_DEVICEINTERFACE)
            Marshal.WriteInt32(Broadcast, 8, 0)
            Marshal.StructureToPtr(HidGuid, IntPtr.Add(Broadcast, 12), False)
            Marshal.Copy(Name, 0, IntPtr.Add(Broadcast, 28), Name.Length)
            Dim WndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
            WndProc.Invoke(Recipient, {Message.Create(Recipient.Handle, WM_DEVICECHANGE, New IntPtr(EventType), Broadcast)})
        Finally
            Marshal.FreeHGlobal(Broadcast)
        End Try
    End Sub

    ' ***************** kernel32.dll ************************

    ''' <summary>
    ''' Opens the device's pseudo-terminal with a FileStream, since Mono's FileStream accepts only
    ''' handles Mono opened, and hands its handle over to the caller's SafeFileHandle.
    ''' </summary>
    Private Function CreateFile(ByVal lpFileName As IntPtr, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As IntPtr
        Dim FileName As String = Marshal.PtrToStringAnsi(lpFileName)
        Dim Device As Device = Devices.FirstOrDefault(Function(D) IsPresent(D) AndAlso String.Equals(D.Path, FileName, StringComparison.OrdinalIgnoreCase))
        If Device Is Nothing Then Return New IntPtr(INVALID_HANDLE_VALUE)
        ' With HIDSTANDIN_HELD=1 another program holds the program's device: only opens with no
        ' access rights succeed.
        If Device Is ProjectDevice AndAlso dwDesiredAccess <> 0 AndAlso Environment.GetEnvironmentVariable("HIDSTANDIN_HELD") = "1" Then Return New IntPtr(INVALID_HANDLE_VALUE)
        Dim Stream As New FileStream(Device.SlavePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim Handle As IntPtr = Stream.SafeFileHandle.DangerousGetHandle
        Stream.SafeFileHandle.SetHandleAsInvalid()
        SyncLock OpenHandles
            OpenHandles(Handle) = Device
        End SyncLock
        Return Handle
    End Function

    ' The process already has its terminal.
    Private Function AllocConsole() As Boolean
        ' Windows returns False when the process already has a console; here the call always
        ' succeeds.
        Return True
    End Function

    ' ***************** Entry points ************************

    Private Delegate Sub PointerSub(ByVal A As IntPtr)
    Private Delegate Function PointerFunction(ByVal A As IntPtr) As Boolean
    Private Delegate Function TwoPointerFunction(ByVal A As IntPtr, ByVal B As IntPtr) As Boolean
    Private Delegate Function CapsFunction(ByVal A As IntPtr, ByVal B As IntPtr) As Int32
    Private Delegate Function StringFunction(ByVal Handle As IntPtr, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
    Private Delegate Function ClassDevsFunction(ByVal A As IntPtr, ByVal B As IntPtr, ByVal C As IntPtr, ByVal Flags As Int32) As IntPtr
    Private Delegate Function EnumFunction(ByVal A As IntPtr, ByVal B As IntPtr, ByVal C As IntPtr, ByVal Index As Int32, ByVal D As IntPtr) As Boolean
    Private Delegate Function DetailFunction(ByVal A As IntPtr, ByVal B As IntPtr, ByVal C As IntPtr, ByVal Size As Int32, ByVal D As IntPtr, ByVal E As IntPtr) As Boolean
    Private Delegate Function RegisterFunction(ByVal A As IntPtr, ByVal B As IntPtr, ByVal Flags As Int32) As IntPtr
    Private Delegate Function CreateFileFunction(ByVal Name As IntPtr, ByVal Access As Int32, ByVal Share As Int32, ByVal Security As IntPtr, ByVal Disposition As Int32, ByVal Flags As Int32, ByVal Template As IntPtr) As IntPtr
    Private Delegate Function NoArgumentFunction() As Boolean

    ''' <summary>
    ''' The stand-in functions by their Windows names.
    ''' </summary>
    Friend Function EntryPoints() As Dictionary(Of String, [Delegate])
        Return New Dictionary(Of String, [Delegate]) From {
            {"HidD_GetHidGuid", New PointerSub(AddressOf HidD_GetHidGuid)},
            {"HidD_GetAttributes", New TwoPointerFunction(AddressOf HidD_GetAttributes)},
            {"HidD_GetManufacturerString", New StringFunction(AddressOf HidD_GetManufacturerString)},
            {"HidD_GetProductString", New StringFunction(AddressOf HidD_GetProductString)},
            {"HidD_GetSerialNumberString", New StringFunction(AddressOf HidD_GetSerialNumberString)},
            {"HidD_GetPreparsedData", New TwoPointerFunction(AddressOf HidD_GetPreparsedData)},
            {"HidD_FreePreparsedData", New PointerFunction(AddressOf HidD_FreePreparsedData)},
            {"HidP_GetCaps", New CapsFunction(AddressOf HidP_GetCaps)},
            {"HidD_FlushQueue", New PointerFunction(AddressOf HidD_FlushQueue)},
            {"SetupDiGetClassDevs", New ClassDevsFunction(AddressOf SetupDiGetClassDevs)},
            {"SetupDiEnumDeviceInterfaces", New EnumFunction(AddressOf SetupDiEnumDeviceInterfaces)},
            {"SetupDiGetDeviceInterfaceDetail", New DetailFunction(AddressOf SetupDiGetDeviceInterfaceDetail)},
            {"SetupDiDestroyDeviceInfoList", New PointerFunction(AddressOf SetupDiDestroyDeviceInfoList)},
            {"RegisterDeviceNotification", New RegisterFunction(AddressOf RegisterDeviceNotification)},
            {"UnregisterDeviceNotification", New PointerFunction(AddressOf UnregisterDeviceNotification)},
            {"CreateFile", New CreateFileFunction(AddressOf CreateFile)},
            {"AllocConsole", New NoArgumentFunction(AddressOf AllocConsole)}
        }
    End Function

End Module
