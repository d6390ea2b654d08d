Option Strict Off
Option Explicit On

Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Project

    ''' <summary>
    ''' These flags are set on the UI thread and read or cleared by the ReadWriteThread loop.
    ''' </summary>
    Private DeviceAttached As Boolean = False
    Private EnterBootloader As Boolean = False
    Private EnableUSBWrite As Boolean = False
    Private ContinousUSBWrite As Boolean = False

    ''' <summary>
    ''' Filled from bytes 2–7 of each input report by DeviceReadUpdate.
    ''' </summary>
    Private ADCIn As UShort = 0
    Private Vdd As UShort = 0
    Private VRefIn As UShort = 0

    ' Must match your device's USB vendor and product IDs.
    Const VendorID As Integer = &H1234
    Const ProductID As Integer = &H1
    ''' <summary>
    ''' Both lengths include the report ID byte.
    ''' </summary>
    Private USBInDataLength As Byte 'Number of bytes in the Input report
    Private USBOutDataLength As Byte 'Number of bytes in the Output report
    Private VersionNumber As UShort 'From the device descriptor
    Private StringBuffer As IntPtr 'Allocates memory for string requests
    Private ManufacturerString As String = Nothing            'Stores a string read from the device
    Private ProductString As String = Nothing            'Stores a string read from the device
    Private SerialString As String = Nothing            'Stores a string read from the device

    ' Used in WM_DEVICECHANGE
    Private DeviceNotificationHandle As IntPtr

    ''' <summary>
    ''' Set when the read/write open fails after the device matched.
    ''' </summary>
    Private ExclusiveAccess As Boolean

    Private FileStreamDeviceData As FileStream
    Private HIDHandle As SafeFileHandle
    Private HIDUsage As String
    Private DeviceDetected As Boolean
    Private DevicePathName As String
    Private TransferInProgress As Boolean = False
    Private ConnectionTried As Boolean = False

    ' Objects
    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid

    ' GUID for HID class devices
    Dim HIDGuid As System.Guid


    ''' <summary>
    ''' Notifications are registered before the first search, so a device attached from then on
    ''' still triggers WndProc. The worker starts only after the first search has set the report
    ''' lengths.
    ''' </summary>
    Private Sub Project_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Request to receive a notification when a device is attached or removed.
        ' WM_DEVICECHANGE will be triggered when a device is attached or removed.

        RegisterDeviceChanges()

        Try

            FindTheHid()
        Catch ex As Exception

            Throw
        End Try

        ReadWriteThread.RunWorkerAsync()
        FormStarup()

    End Sub

    ' ***************** Begin WM_DEVICECHANGE ************************

    'RegisterDeviceChanges requests to receive a notification for changes in
    'Windows' device list.
    '
    Private Sub RegisterDeviceChanges()

        Dim devBroadcastDeviceInterface As New DeviceManagement.DEV_BROADCAST_DEVICEINTERFACE
        Dim devBroadcastDeviceInterfaceBuffer As IntPtr


        ' Get the GUID for all system HIDs.
        Hid.HidD_GetHidGuid(HIDGuid)

        devBroadcastDeviceInterface.dbcc_devicetype = DeviceManagement.DBT_DEVTYP_DEVICEINTERFACE
        ' dbcc_size must equal the marshaled size of the structure being copied into the buffer.
        devBroadcastDeviceInterface.dbcc_size = Marshal.SizeOf(devBroadcastDeviceInterface)
        devBroadcastDeviceInterface.dbcc_reserved = 0
        ' Specify the interface class to receive notifications about.
        devBroadcastDeviceInterface.dbcc_classguid = HIDGuid

        devBroadcastDeviceInterfaceBuffer = IntPtr.Zero

        ' Allocate memory for the buffer that holds the DEV_BROADCAST_DEVICEINTERFACE structure.
        devBroadcastDeviceInterfaceBuffer = Marshal.AllocHGlobal(Marshal.SizeOf(devBroadcastDeviceInterface))

        ' Copy the devBroadcastDeviceInterface structure to the buffer.
        Marshal.StructureToPtr(devBroadcastDeviceInterface, devBroadcastDeviceInterfaceBuffer, False)

        ' ***
        ' API function summary:
        ' RegisterDeviceNotification (hRecipient, NotificationFilter, Flags);
        '
        ' hRecipient - handle to the window that will receive 
        ' device events
        '
        ' NotificationFilter - pointer to a structure that specifies the 
        ' type of device to be monitored.
        '
        ' Flags:
        '
        ' DEVICE_NOTIFY_ALL_INTERFACE_CLASSES (&H4)
        ' -or-
        ' DEVICE_NOTIFY_SERVICE_HANDLE (&H1)
        '
        ' DEVICE_NOTIFY_WINDOW_HANDLE indicates the handle is a window handle.

        ' If the dbcc_classguid member of DevBroadcastDeviceInterface is 
        ' set to GUID_NULL, this function
        ' returns events for all devices.
        ' ***
        ' Register to receive notifications when a device is attached or removed.
        DeviceNotificationHandle = DeviceManagement.RegisterDeviceNotification(Me.Handle, devBroadcastDeviceInterfaceBuffer, DeviceManagement.DEVICE_NOTIFY_WINDOW_HANDLE)
        ' ***
        ' API function summary:
        'RegisterDeviceNotification (hRecipient, NotificationFilter, Flags)
        '
        ' Parameters: 
        '
        ' hRecipient - Handle to the window or service that will receive 
        ' device events.
        '
        ' NotificationFilter - Pointer to a DEV_BROADCAST_DEVICEINTERFACE header 
        ' that specifies the device interface class
        ' for which notification is requested.
        '
        ' Flags - Specifies whether the hRecipient parameter is a window
        ' handle or a service handle.
        '
        ' Return value: If the function succeeds, the return value is a device
        ' notification handle.
        ' If the function fails, the return value is NULL.
        ' ***

        ' Free the memory allocated previously by AllocHGlobal.
        Marshal.FreeHGlobal(devBroadcastDeviceInterfaceBuffer)

    End Sub


    ' ******************************************************************************
    ' WndProc
    ' * Purpose: Monitors all windows messages.
    ' Captures messages that notify about device changes. 
    ' ******************************************************************************
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' ***
        ' API function summary: WM_DEVICECHANGE = 
        '       Application sends this message or an application-
        '       defined message to the hWnd parameter specified by 
        '       RegisterDeviceNotification when a device is being 
        '       added or removed. 
        ' ***
        ' WParam indicates the type of change.
        ' DBT_DEVICEARRIVAL = A device has been inserted and is now available.
        ' DBT_DEVICEREMOVECOMPLETE = A device has been removed.
        ' LParam may point to a DEV_BROADCAST_HDR.
        ' ***
        'Catch windows messages that the device has been added or removed
        'and find out if the Hid is part of the bunch.

        Try
            ' Only arrival and removal-complete events are acted on. Every message, including
            ' these, still reaches MyBase.WndProc.
            If (m.Msg = DeviceManagement.WM_DEVICECHANGE) And ((m.WParam.ToInt32 = (DeviceManagement.DBT_DEVICEARRIVAL)) Or (m.WParam.ToInt32 = (DeviceManagement.DBT_DEVICEREMOVECOMPLETE))) Then
                ' WParam contains a value that indicates whether a device was inserted or removed.

                If (m.WParam.ToInt32 = DeviceManagement.DBT_DEVICEREMOVECOMPLETE) Then
                    ' Get the name of the one that's been disconnected.
                    ' If it's a HID in use, then action.
                    If (MyDeviceManagement.DeviceNameMatch(m, DevicePathName)) Then
                        ' Yup, it's the HID that's been disconnected.
                        ' Close the device handle. Don't want to handle a disconnect error
                        ' when disconnecting the device of a previously used handle.
                        HIDHandle.Close()
                        ' Tell other functions, that no device is connected.
                        DeviceDetected = False
                        ' Clearing DeviceAttached here stops the worker from starting new
                        ' exchanges on the closed handle.
                        DeviceDisconnected()
                    End If
                ElseIf Not (DeviceDetected) Then
                    ' The hid was not detected and may be connected now.
                    ' Find out if it's connected. 
                    FindTheHid()
                End If
            End If
            ' Let the base form process the message.
            MyBase.WndProc(m)
        Catch ex As Exception
            ' Catch any exceptions and rethrow.
            Throw
        End Try
    End Sub

    ' ******************************************************************************
    ' OnDeviceChange
    ' 
    ' * Purpose: ' Called when a device change message arrives.
    '
    ' * Accepts: m: the message
    ' ******************************************************************************
    Friend Sub OnDeviceChange(ByVal m As Message)

        Try
            ' The WParam value identifies what kind of device event has occurred.
            Select Case m.WParam.ToInt32

                ' Find out if a device was attached.
                ' If yes, see if it's ours.
                Case DeviceManagement.DBT_DEVICEARRIVAL

                    ' See if this is our device.
                    If (MyDeviceManagement.DeviceNameMatch(m, DevicePathName)) Then

                        ' Matching against DevicePathName only recognizes the path stored by an
                        ' earlier successful FindTheHid.
                        DeviceConnected()
                    End If

                    'This portion triggers an action when a known device is removed.
                Case DeviceManagement.DBT_DEVICEREMOVECOMPLETE

                    ' See if our device is attached.
                    If (MyDeviceManagement.DeviceNameMatch(m, DevicePathName)) Then
                        DeviceDetected = False
                        DeviceDisconnected()

                    End If

            End Select

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ' ******************************************************************************
    ' FindTheHid
    ' * Purpose: Use a series of API calls to find a HID with a specified 
    ' Vendor ID and Product ID.
    '
    ' * Returns: True if the device is detected.
    '
    ' ******************************************************************************
    Private Function FindTheHid() As Boolean
        ' This holds up to 128 device paths. Unused slots stay Nothing, and that ends the search
        ' loop.
        Dim Devices(127) As String
        Dim DeviceNumber As Int32
        Dim DeviceFound As Boolean
        Dim InBuffer As Byte()
        Dim OutBuffer As Byte()

        Try
            ' This lets Project_FormClosed know that handles or notifications may need releasing.
            ConnectionTried = True

            ' ***
            ' API function: HidD_GetHidGuid
            ' Get the GUID for all system HIDs.
            ' Returns: the GUID in HIDGuid.
            ' ***
            DeviceDetected = False

            Hid.HidD_GetHidGuid(HIDGuid)

            ' FindDeviceFromGuid returns device paths for connected devices with a specified GUID.
            DeviceFound = MyDeviceManagement.FindDeviceFromGuid(HIDGuid, Devices)

            If DeviceFound Then

                ' ***
                ' Examine each device path in the information set.
                ' Device paths are needed to get a handle to the device.
                ' ***
                DeviceNumber = 0

                ' The loop stops at the first empty slot or at a match. DeviceNumber is
                ' incremented past the match, which is why the path is saved inside the loop.
                Do

                    ' The HID is found if the VID and PID match.
                    ' If found, get device capabilities.

                    ' ***
                    ' API function: CreateFile 
                    ' Purpose: retrieves a handle to a device.
                    '
                    ' Accepts:
                    ' A device path name returned by FindDeviceFromGuid that
                    ' specifies the name of the device to open.
                    '
                    ' Returns: an open handle.
                    ' ***

                    ' Opens a handle without read or write access, shared with other applications.
                    HIDHandle = FileIO.CreateFile(Devices(DeviceNumber), _
                        (0), _
                        (FileShare.Read Or FileShare.Write), _
                        IntPtr.Zero, _
                        (FileMode.Open), _
                        0, 0)

                    ' ***
                    ' If the handle is valid, try getting the attributes of that device.
                    ' Otherwise, the device is not found and
                    ' do nothing.
                    ' If it is valid, find out if this is our device.
                    '
                    ' API function: HidD_GetAttributes
                    ' Purpose: retrieves a HIDD_ATTRIBUTES structure containing 
                    ' the Vendor ID, Product ID, and Product Version Number for 
                    ' a device. 
                    '
                    ' Accepts:
                    ' A handle to the device.
                    ' A pointer to receive a HIDD_ATTRIBUTES structure.
                    '
                    ' Returns: true or false
                    ' ***
                    If (HIDHandle.IsInvalid = False) Then

                        ' Size must be set to the marshaled structure size before
                        ' HidD_GetAttributes fills the structure.
                        MyHid.DeviceAttributes.Size = Marshal.SizeOf(MyHid.DeviceAttributes)

                        Dim Result As Boolean = Hid.HidD_GetAttributes(HIDHandle, _
                                    MyHid.DeviceAttributes)
                        If (Result) Then

                            ' Find out if the device matches the one being looked for.
                            If ((MyHid.DeviceAttributes.VendorID = VendorID) _
                                And (MyHid.DeviceAttributes.ProductID = ProductID)) Then
                                ' ***
                                ' The device that's we're looking for.
                                ' ***
                                DeviceDetected = True

                                ' ***
                                ' Save the version number.
                                ' ***
                                VersionNumber = MyHid.DeviceAttributes.VersionNumber


                                'Read string descriptors
                                StringBuffer = Marshal.AllocHGlobal(126)
                                ' The 126-byte buffer holds up to 63 UTF-16 characters. If a call
                                ' fails, the field is not cleared first and keeps the value from
                                ' an earlier detection.
                                If Hid.HidD_GetManufacturerString(HIDHandle, StringBuffer, 126) Then
                                    ManufacturerString = Marshal.PtrToStringAuto(StringBuffer)
                                End If
                                If Hid.HidD_GetProductString(HIDHandle, StringBuffer, 126) Then
                                    ProductString = Marshal.PtrToStringAuto(StringBuffer)
                                End If

                                If Hid.HidD_GetSerialNumberString(HIDHandle, StringBuffer, 126) Then
                                    SerialString = Marshal.PtrToStringAuto(StringBuffer)
                                End If
                                Marshal.FreeHGlobal(StringBuffer)
                                ' In VB, a string compared to Nothing also matches "". An empty
                                ' descriptor therefore shows as "N/A" too.
                                If ManufacturerString = Nothing Then
                                    ManufacturerString = "N/A"
                                End If

                                If ProductString = Nothing Then
                                    ProductString = "N/A"
                                End If

                                If SerialString = Nothing Then
                                    SerialString = "N/A"
                                End If

                                ' Store the device's path name for handle requests.
                                DevicePathName = Devices(DeviceNumber)
                            Else
                                ' The HID doesn't match.
                                DeviceDetected = False
                                HIDHandle.Close()
                            End If
                        Else
                            ' Unable to get the Hid attributes.
                            DeviceDetected = False
                            HIDHandle.Close()
                        End If
                    End If
                    ' Keep looking until we find the device or
                    ' there are no devices left to examine.
                    DeviceNumber = DeviceNumber + 1
                Loop Until (Devices(DeviceNumber) = Nothing _
                    Or DeviceNumber = Devices.Length _
                    Or DeviceDetected = True)
            End If
            ' ***
            ' If the device was detected, get some device information.
            ' ***
            If DeviceDetected = True Then

                ' Get the Input and Output report byte lengths.
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(HIDHandle)

                HIDUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                ' These are stored in a Byte, so report lengths above 255 throw OverflowException
                ' here.
                USBInDataLength = MyHid.Capabilities.InputReportByteLength

                USBOutDataLength = MyHid.Capabilities.OutputReportByteLength

                ' The first handle was opened with no access rights, only to query attributes and
                ' capabilities. It is closed and the path reopened for reading and writing.
                HIDHandle.Close()


                ' Open the device for reading and writing.
                HIDHandle = FileIO.CreateFile(DevicePathName, _
                   ((FileIO.GENERIC_READ) Or (FileIO.GENERIC_WRITE)), _
                   (FileShare.Read Or FileShare.Write), _
                   IntPtr.Zero, _
                   FileMode.Open, 0, 0)


                If Not (HIDHandle.IsInvalid) Then
                    ' The device is detected and opened.
                    ' Prepare to read and write reports using the FileStream.

                    ' Set the buffer lengths to the Input report length.
                    If MyHid.Capabilities.InputReportByteLength > 0 Then
                        Array.Resize(InBuffer, MyHid.Capabilities.InputReportByteLength)
                        ' The stream buffer is sized to one input report and opened synchronously,
                        ' so each Read blocks the worker until a report arrives. The stream is
                        ' only created when the device has input reports.
                        FileStreamDeviceData = New FileStream(HIDHandle, FileAccess.ReadWrite, InBuffer.Length, False)
                    End If

                    If MyHid.Capabilities.OutputReportByteLength > 0 Then
                        ' Set the size of the Output report buffer.
                        Array.Resize(OutBuffer, MyHid.Capabilities.OutputReportByteLength)
                    End If

                    MyHid.FlushQueue(HIDHandle)

                Else
                    ' The device couldn't be opened.

                    ExclusiveAccess = True
                    DeviceDetected = False

                End If
            End If

            ' The labels and buttons are refreshed on every search, found or not. FindTheHid runs
            ' from Load and WndProc, both on the UI thread.
            If (DeviceDetected) Then

                ' This means we connected to the HID.

                DeviceConnected()
            Else
                ' No device was connected to the HID object.

                DeviceDisconnected()
            End If

            Return DeviceDetected


        Catch ex As Exception

            Throw

        End Try

    End Function

    ''' <summary>
    ''' The loop never exits. The empty Catch keeps it running after a failed read or write, for
    ''' example when the device is removed mid-transfer.
    ''' </summary>
    Private Sub ReadWriteThread_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ReadWriteThread.DoWork

        Dim InReport As Byte()
        Dim OutReport As Byte()
        Dim ByteIndex As Int32


        Do
            Try


                If (DeviceAttached And EnableUSBWrite) Then

                    ' This makes each request one-shot. In Manual and Interval mode the flag
                    ' clears after one exchange, so the next exchange waits for Button2, Button1
                    ' or the next USBUpdateTimer tick. In Continuous mode it stays True, so the
                    ' loop runs exchanges back to back.
                    EnableUSBWrite = ContinousUSBWrite


                    ' With Option Strict Off, CanWrite converts to -1 (all bits set) when True, so
                    ' the And yields the report length itself or 0. For example, 65 And -1 = 65,
                    ' which counts as True. A zero length or a closed stream skips the write.
                    If ((MyHid.Capabilities.OutputReportByteLength And FileStreamDeviceData.CanWrite)) Then
                        Array.Resize(OutReport, MyHid.Capabilities.OutputReportByteLength)
                        DeviceWrite(OutReport)
                        FileStreamDeviceData.Write(OutReport, 0, OutReport.Length)
                    End If

                    ' The same length-and-flag test as the write branch. The read runs after the
                    ' write in the same pass, so the reply is read right after its request.
                    If ((MyHid.Capabilities.InputReportByteLength And FileStreamDeviceData.CanRead)) Then

                        ' Set the Input report buffer size to InputReportByteLength (from HIDP_CAPS),
                        ' which includes the leading report ID byte.
                        Array.Resize(InReport, MyHid.Capabilities.InputReportByteLength)
                        'Initialize the first byte of the Input report buffer with the report ID.
                        'If the device doesn't employ numbered reports, set the value to zero.
                        InReport(0) = 0

                        ' Set the rest of the Input report buffer to &HFF 
                        ' to distinguish the bytes if fewer bytes than expected are returned.
                        For ByteIndex = 1 To InReport.Length - 1
                            ' The &HFF fill makes the bytes the device did not return stand out
                            ' from real data.
                            InReport(ByteIndex) = &HFF
                        Next ByteIndex

                        ' Read a report from the device.

                        FileStreamDeviceData.Read(InReport, 0, InReport.Length)

                        ' Store the values the device has returned.
                        DeviceReadUpdate(InReport)

                    End If

                Else

                    ' This short sleep keeps the idle loop from spinning at full CPU while no
                    ' exchange is pending or no device is attached.
                    Thread.Sleep(5)
                End If

            Catch ex As Exception

            End Try
        Loop


    End Sub

    ''' <summary>
    ''' The stream is closed before the handle it wraps. The handle is closed only if it was ever
    ''' opened.
    ''' </summary>
    Private Sub DisconnectHID()

        ' Note that the device handles must be closed also
        ' after receving a notification that the device was 
        ' removed because I can't disconnect from a HID that's
        ' no longer attached.


        If Not (FileStreamDeviceData Is Nothing) Then
            FileStreamDeviceData.Close()
        End If
        ' Don't try to close it if it wasn't ever opened.
        If (Not (HIDHandle Is Nothing) AndAlso (Not HIDHandle.IsInvalid)) Then
            ' The device was detected and all handles were opened at some point.
            HIDHandle.Close()


        End If

        DeviceDetected = False

    End Sub


    Private Sub Project_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        FormClose()
        ' Cleanup only runs when FindTheHid has been entered at least once.
        If (ConnectionTried) Then
            Try
                ' Disconnect from the device and perform post disconnection cleanup.
                DisconnectHID()
                ' Call the DeviceManagement object's StopReceivingDeviceNotifications.
                MyDeviceManagement.StopReceivingDeviceNotifications(DeviceNotificationHandle)
            Catch ex As Exception
                Throw
            End Try
        End If

    End Sub

    Public Sub FormStarup()

    End Sub

    Private Sub FormClose()

    End Sub

    ''' <summary>
    ''' The mode controls are refreshed here because Button2's enabled state depends on
    ''' DeviceAttached.
    ''' </summary>
    Private Sub DeviceConnected()

        DeviceAttached = True

        FormUpdateTimer.Enabled = True

        Button1.Enabled = True

        USBWriteModeSelectionUpdate()

        LabelStatus.Text = "Status: Connected"

        ' The report lengths include the leading report ID byte, so one is subtracted to show data
        ' bytes only. For example, 65 is shown as 64.
        LabelInputDataLength.Text = "Input Data Length: " & (USBInDataLength - 1).ToString

        LabelOutputDataLength.Text = "Output Data Length: " & (USBOutDataLength - 1).ToString

        ' The high byte becomes the major number and the low byte the two-digit minor. For
        ' example, &H0102 = 258 gives 258 \ 256 = 1 and 258 Mod 256 = 2, shown as "1.02".
        LabelVersion.Text = ("Version: " & (VersionNumber \ 256).ToString & "." & (VersionNumber Mod 256).ToString("D2"))

        LabelManufacturer.Text = "Manufacturer: " & ManufacturerString

        LabelProduct.Text = "Product: " & ProductString

        LabelSerial.Text = "Serial: " & SerialString

    End Sub

    Private Sub DeviceDisconnected()

        DeviceAttached = False

        FormUpdateTimer.Enabled = False

        Button1.Enabled = False

        USBWriteModeSelectionUpdate()

        LabelStatus.Text = "Status: Disconnected"

        LabelInputDataLength.Text = "Input Data Length: N/A"

        LabelOutputDataLength.Text = "Output Data Length: N/A"

        LabelVersion.Text = "Version: N/A"

        LabelManufacturer.Text = "Manufacturer: N/A"

        LabelProduct.Text = "Product: N/A"

        LabelSerial.Text = "Serial: N/A"

    End Sub


    ''' <summary>
    ''' Ticks only request an exchange. Since the worker clears the flag after one pass, there is at
    ''' most one exchange per interval.
    ''' </summary>
    Private Sub USBUpdateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles USBUpdateTimer.Tick

        EnableUSBWrite = True

    End Sub

    ''' <summary>
    ''' This needs at least 8 bytes. A shorter report throws inside the worker's Try, and the three
    ''' values keep their previous readings.
    ''' </summary>
    Private Sub DeviceReadUpdate(ByVal USBInData As Byte())

        ' The input report layout is byte 0 for the report ID, then three big-endian 16-bit
        ' values: ADC in bytes 2–3, Vdd in bytes 4–5, VRefIn in bytes 6–7. For example, bytes
        ' &H03, &HFF give 3 * 256 + 255 = 1023.
        ADCIn = USBInData(1)

        ADCIn = USBInData(2) * &H100 + USBInData(3)

        Vdd = USBInData(4) * &H100 + USBInData(5)

        VRefIn = USBInData(6) * &H100 + USBInData(7)

    End Sub

    ''' <summary>
    ''' Every byte starts as &amp;HFF. Only the command bytes set below differ from that fill.
    ''' </summary>
    Private Sub DeviceWrite(ByRef USBOutData As Byte())

        'Set all bytes to 0xFF
        For i As Integer = 0 To USBOutData.Length - 1 Step 1


            USBOutData(i) = &HFF

        Next i

        ' Byte 0 is the report ID, and 0 is used for devices without numbered reports. Bytes 1 and
        ' 2 are written unconditionally, so the output report must be at least 3 bytes long.
        USBOutData(0) = &H0 'Needed as the report type, required as first byte of a write
        USBOutData(1) = &H55

        If EnterBootloader Then

            ' The flag is cleared while building the report, so only one output report carries the
            ' bootloader request. Later writes go back to the &H55 form.
            EnterBootloader = False


            USBOutData(1) = &HAA
            USBOutData(2) = &H64

        End If



    End Sub

    ''' <summary>
    ''' RadioButton1 to RadioButton4 are Disabled, Manual, Interval and Continuous. Selecting
    ''' Manual, Interval or Continuous sets EnableUSBWrite, so one exchange happens right away.
    ''' Button2 is only usable in Manual mode while a device is attached.
    ''' </summary>
    Private Sub USBWriteModeSelectionUpdate()

        If RadioButton1.Checked Then
            'Disabled
            EnableUSBWrite = False
            Button2.Enabled = False
            NumericUpDown1.Enabled = False
            USBUpdateTimer.Enabled = False
            ContinousUSBWrite = False

        ElseIf RadioButton2.Checked Then
            'Manual
            EnableUSBWrite = True
            Button2.Enabled = DeviceAttached
            NumericUpDown1.Enabled = False
            USBUpdateTimer.Enabled = False
            ContinousUSBWrite = False


        ElseIf RadioButton3.Checked Then
            EnableUSBWrite = True

            Button2.Enabled = False

            NumericUpDown1.Enabled = True

            ' NumericUpDown1 ranges from 1 to 88888, so this value is a poll interval in
            ' milliseconds.
            If NumericUpDown1.Value Then
                USBUpdateTimer.Interval = NumericUpDown1.Value
            End If
            USBUpdateTimer.Enabled = True

            ContinousUSBWrite = False

        ElseIf RadioButton4.Checked Then

            ' Continuous mode leaves NumericUpDown1's enabled state as the previous mode set it.
            EnableUSBWrite = True
            Button2.Enabled = False
            USBUpdateTimer.Enabled = False
            ContinousUSBWrite = True

        End If

    End Sub

    Private Sub FormUpdateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FormUpdateTimer.Tick

    End Sub

    ''' <summary>
    ''' These are fixed offsets from the form width, so the controls keep their distance from the
    ''' right edge as the window resizes.
    ''' </summary>
    Private Sub Project_Resize(sender As System.Object, e As System.EventArgs) Handles Me.Resize

        GroupBoxDeviceInformation.Width = Me.Width - 40

        GroupBoxUSBCommunication.Width = Me.Width - 40

        Button1.Left = Me.Width - 146


        Button2.Left = Me.Width - 171

        NumericUpDown1.Left = Me.Width - 96

        Label6.Left = Me.Width - 202

    End Sub

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged

        USBWriteModeSelectionUpdate()

    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged

        USBWriteModeSelectionUpdate()

    End Sub

    Private Sub RadioButton3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged

        USBWriteModeSelectionUpdate()

    End Sub

    Private Sub RadioButton4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton4.CheckedChanged

        USBWriteModeSelectionUpdate()

    End Sub

    ''' <summary>
    ''' This also works in Disabled mode. The worker sends on the next pass whenever a device is
    ''' attached and the flag is set.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        EnableUSBWrite = True
        EnterBootloader = True
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        EnableUSBWrite = True

    End Sub

    Private Sub NumericUpDown1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged

        USBUpdateTimer.Interval = NumericUpDown1.Value

    End Sub


End Class
