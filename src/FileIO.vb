Imports Microsoft.Win32.SafeHandles

''' <summary>
''' kernel32's CreateFile, which opens the HID's device path for HidD_ calls and report transfers.
''' </summary>
Public Class FileIO

    Public Const GENERIC_READ As Int32 = &H80000000
    Public Const GENERIC_WRITE As Int32 = &H40000000

    ' dwCreationDisposition OPEN_EXISTING is 3, the value of FileMode.Open.
    Public Declare Auto Function CreateFile Lib "kernel32.dll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle

End Class
