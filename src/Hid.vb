Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

''' <summary>
''' hid.dll calls and the attributes and capabilities of the HID that FindTheHid opened.
''' </summary>
Public Class Hid

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Int32
        Public VendorID As UInt16
        Public ProductID As UInt16
        Public VersionNumber As UInt16
    End Structure

    ' The report lengths include the report ID byte.
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public Usage As Int16
        Public UsagePage As Int16
        Public InputReportByteLength As Int16
        Public OutputReportByteLength As Int16
        Public FeatureReportByteLength As Int16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=17)> Public Reserved() As Int16
        Public NumberLinkCollectionNodes As Int16
        Public NumberInputButtonCaps As Int16
        Public NumberInputValueCaps As Int16
        Public NumberInputDataIndices As Int16
        Public NumberOutputButtonCaps As Int16
        Public NumberOutputValueCaps As Int16
        Public NumberOutputDataIndices As Int16
        Public NumberFeatureButtonCaps As Int16
        Public NumberFeatureValueCaps As Int16
        Public NumberFeatureDataIndices As Int16
    End Structure

    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    Public Declare Sub HidD_GetHidGuid Lib "hid.dll" (ByRef HidGuid As System.Guid)
    Public Declare Function HidD_GetAttributes Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    ' Each string call fills Buffer with at most BufferLength bytes.
    Public Declare Function HidD_GetManufacturerString Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
    Public Declare Function HidD_GetProductString Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
    Public Declare Function HidD_GetSerialNumberString Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByVal Buffer As IntPtr, ByVal BufferLength As Int32) As Boolean
    Private Declare Function HidD_GetPreparsedData Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle, ByRef PreparsedData As IntPtr) As Boolean
    Private Declare Function HidD_FreePreparsedData Lib "hid.dll" (ByVal PreparsedData As IntPtr) As Boolean
    Private Declare Function HidD_FlushQueue Lib "hid.dll" (ByVal HidDeviceObject As SafeFileHandle) As Boolean
    Private Declare Function HidP_GetCaps Lib "hid.dll" (ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Int32

    ''' <summary>
    ''' The capabilities come from the device's preparsed data, which is freed again here.
    ''' </summary>
    Public Function GetDeviceCapabilities(ByVal HidHandle As SafeFileHandle) As HIDP_CAPS

        Dim PreparsedData As IntPtr = IntPtr.Zero
        Dim DeviceCapabilities As New HIDP_CAPS

        If HidD_GetPreparsedData(HidHandle, PreparsedData) Then
            HidP_GetCaps(PreparsedData, DeviceCapabilities)
            HidD_FreePreparsedData(PreparsedData)
        End If

        Return DeviceCapabilities

    End Function

    ''' <summary>
    ''' Describes the top-level collection, for example "Usage Page: FF00, Usage: 1".
    ''' </summary>
    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String

        Return "Usage Page: " & Hex(MyCapabilities.UsagePage) & ", Usage: " & Hex(MyCapabilities.Usage)

    End Function

    ''' <summary>
    ''' Discards the Input reports buffered before the device was opened for reading.
    ''' </summary>
    Public Function FlushQueue(ByVal HidHandle As SafeFileHandle) As Boolean

        Return HidD_FlushQueue(HidHandle)

    End Function

End Class
