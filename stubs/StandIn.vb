' Stands in for Windows on Mono: Install hands the program's hid.dll, setupapi.dll, user32.dll and
' kernel32.dll calls to the functions in Windows.vb and plugs in the devices; Main then runs the
' program in this process with this process's options.
Imports System.IO
Imports System.Runtime.InteropServices

Public Module StandIn

    ' The library name that Mono's DLL map sends the Windows calls to.
    Private Const StandInLibrary As String = "WindowsStandIn"

    Private Delegate Function LoadFunction(ByVal Name As IntPtr, ByVal Flags As Int32, ByVal ErrorMessage As IntPtr, ByVal UserData As IntPtr) As IntPtr
    Private Delegate Function SymbolFunction(ByVal Handle As IntPtr, ByVal Name As IntPtr, ByVal ErrorMessage As IntPtr, ByVal UserData As IntPtr) As IntPtr

    Private Declare Function mono_dl_fallback_register Lib "__Internal" (ByVal LoadFunction As LoadFunction, ByVal SymbolFunction As SymbolFunction, ByVal CloseFunction As IntPtr, ByVal UserData As IntPtr) As IntPtr
    ' A DllImport rather than a Declare, which can't pass Nothing for a string.
    <DllImport("__Internal")>
    Private Sub mono_dllmap_insert(ByVal Assembly As IntPtr, ByVal Dll As String, ByVal Func As String, ByVal TargetDll As String, ByVal TargetFunc As String)
    End Sub

    ' Kept here so the delegates behind the function pointers stay alive.
    Private Load As LoadFunction
    Private Symbol As SymbolFunction
    Private EntryPoints As Dictionary(Of String, [Delegate])
    Private ReadOnly Pointers As New Dictionary(Of String, IntPtr)

    <STAThread>
    Sub Main(ByVal Arguments As String())
        Install()
        AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Project.exe"), Arguments)
    End Sub

    ''' <summary>
    ''' Must run before Mono compiles any method that calls the Windows functions. Runs once.
    ''' </summary>
    Public Sub Install()
        If EntryPoints IsNot Nothing Then Return
        EntryPoints = Windows.EntryPoints()
        For Each Entry As KeyValuePair(Of String, [Delegate]) In EntryPoints
            Pointers(Entry.Key) = Marshal.GetFunctionPointerForDelegate(Entry.Value)
        Next
        Load = AddressOf LoadLibrary
        Symbol = AddressOf GetSymbol
        mono_dl_fallback_register(Load, Symbol, IntPtr.Zero, IntPtr.Zero)

        mono_dllmap_insert(IntPtr.Zero, "hid.dll", Nothing, StandInLibrary, Nothing)
        mono_dllmap_insert(IntPtr.Zero, "setupapi.dll", Nothing, StandInLibrary, Nothing)
        ' Mono maps kernel32.dll and user32.dll to a library of its own, so these go one by one.
        For Each Name As String In {"CreateFile", "AllocConsole"}
            mono_dllmap_insert(IntPtr.Zero, "kernel32.dll", Name, StandInLibrary, Name)
        Next
        For Each Name As String In {"RegisterDeviceNotification", "UnregisterDeviceNotification"}
            mono_dllmap_insert(IntPtr.Zero, "user32.dll", Name, StandInLibrary, Name)
        Next

        Windows.PlugInDevices()
    End Sub

    ' Mono tries several spellings of the library's file name; any that holds the name is ours.
    Private Function LoadLibrary(ByVal Name As IntPtr, ByVal Flags As Int32, ByVal ErrorMessage As IntPtr, ByVal UserData As IntPtr) As IntPtr
        Dim LibraryName As String = Marshal.PtrToStringAnsi(Name)
        If LibraryName IsNot Nothing AndAlso LibraryName.Contains(StandInLibrary) Then
            Return New IntPtr(1)
        End If
        Return IntPtr.Zero
    End Function

    Private Function GetSymbol(ByVal Handle As IntPtr, ByVal Name As IntPtr, ByVal ErrorMessage As IntPtr, ByVal UserData As IntPtr) As IntPtr
        Dim Pointer As IntPtr = IntPtr.Zero
        Pointers.TryGetValue(Marshal.PtrToStringAnsi(Name), Pointer)
        Return Pointer
    End Function

End Module
