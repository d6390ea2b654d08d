' Stands in for a USB HID device, which these machines don't have. Its channel is a
' pseudo-terminal: CreateFile hands the program the slave side, and the device's thread reads
' Output reports from the master side and writes Input reports back.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Project.DeviceManagement

Public Class Device

    Private Const O_RDWR As Int32 = &H2
    Private Const O_NOCTTY As Int32 = &H100
    Private Const TCSANOW As Int32 = 0
    Private Const TCIFLUSH As Int32 = 0
    ' Offsets of c_cc(VTIME) and c_cc(VMIN) in Linux's struct termios.
    Private Const TermiosVTime As Int32 = 22
    Private Const TermiosVMin As Int32 = 23

    Private Declare Function posix_openpt Lib "libc" (ByVal Flags As Int32) As Int32
    Private Declare Function grantpt Lib "libc" (ByVal Fd As Int32) As Int32
    Private Declare Function unlockpt Lib "libc" (ByVal Fd As Int32) As Int32
    Private Declare Function ptsname Lib "libc" (ByVal Fd As Int32) As IntPtr
    Private Declare Function open Lib "libc" (ByVal Path As String, ByVal Flags As Int32) As Int32
    Private Declare Function close Lib "libc" (ByVal Fd As Int32) As Int32
    Private Declare Function read Lib "libc" (ByVal Fd As Int32, ByVal Buffer As Byte(), ByVal Count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal Fd As Int32, ByVal Buffer As Byte(), ByVal Count As IntPtr) As IntPtr
    Private Declare Function tcgetattr Lib "libc" (ByVal Fd As Int32, ByVal Termios As Byte()) As Int32
    Private Declare Sub cfmakeraw Lib "libc" (ByVal Termios As Byte())
    Private Declare Function tcsetattr Lib "libc" (ByVal Fd As Int32, ByVal Actions As Int32, ByVal Termios As Byte()) As Int32
    Private Declare Function tcflush Lib "libc" (ByVal Fd As Int32, ByVal QueueSelector As Int32) As Int32

    Public ReadOnly VendorID As UInt16
    Public ReadOnly ProductID As UInt16
    Public ReadOnly VersionNumber As UInt16
    Public ReadOnly Manufacturer As String
    Public ReadOnly Product As String
    Public ReadOnly Serial As String
    Public ReadOnly Path As String
    ' Report ID byte plus 64 data bytes, for Input and Output reports alike.
    Public ReadOnly ReportLength As Int16 = 65
    Public ReadOnly Vdd As UInt16 = 3300
    Public ReadOnly VRef As UInt16 = 2048

    Public Plugged As Boolean
    Public SlavePath As String
    Public Answered As Int32 = 0
    Public LastReport As Byte()

    Private MasterFd As Int32
    ' The device keeps a slave descriptor of its own, so the master still blocks on read while the
    ' program has no handle open, and Flush can reach the slave's input queue.
    Private SlaveFd As Int32

    Public Sub New(ByVal VendorID As UInt16, ByVal ProductID As UInt16, ByVal VersionNumber As UInt16, ByVal Manufacturer As String, ByVal Product As String, ByVal Serial As String)
        Me.VendorID = VendorID
        Me.ProductID = ProductID
        Me.VersionNumber = VersionNumber
        Me.Manufacturer = Manufacturer
        Me.Product = Product
        Me.Serial = Serial
        Path = String.Format("\\?\hid#vid_{0:x4}&pid_{1:x4}#{2}#{3:B}", VendorID, ProductID, Serial, Windows.HidGuid)
        PlugIn()
        Dim Worker As New Thread(AddressOf Serve)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Private Sub PlugIn()
        Dim Termios(255) As Byte
        MasterFd = posix_openpt(O_RDWR Or O_NOCTTY)
        grantpt(MasterFd)
        unlockpt(MasterFd)
        SlavePath = Marshal.PtrToStringAnsi(ptsname(MasterFd))
        SlaveFd = open(SlavePath, O_RDWR Or O_NOCTTY)
        ' Raw mode, and a read returns only once a whole report has arrived. Linux honours VMIN
        ' only up to 64 bytes, a tty read's piece; each report is written at once, so its last
        ' byte is there by then.
        tcgetattr(SlaveFd, Termios)
        cfmakeraw(Termios)
        Termios(TermiosVMin) = Math.Min(ReportLength, 64S)
        Termios(TermiosVTime) = 0
        tcsetattr(SlaveFd, TCSANOW, Termios)
        Plugged = True
    End Sub

    ' Closing the master hangs up every handle the program holds on the slave.
    Private Sub Unplug()
        Plugged = False
        close(SlaveFd)
        close(MasterFd)
    End Sub

    ''' <summary>
    ''' Discards the Input reports that the program hasn't read yet.
    ''' </summary>
    Public Sub Flush()
        tcflush(SlaveFd, TCIFLUSH)
    End Sub

    ''' <summary>
    ''' Answers each Output report with an Input report holding the readings: bytes 2-3 how many
    ''' reports were answered, 4-5 Vdd, 6-7 VRef, big-endian. The bootloader request (&amp;HAA,
    ''' &amp;H64) makes the device leave and, a second later, come back as itself.
    ''' </summary>
    Private Sub Serve()
        Do
            Dim Report(ReportLength - 1) As Byte
            Dim Count As Int32 = 0
            Do While Count < Report.Length
                Dim Chunk(Report.Length - Count - 1) As Byte
                Dim Got As Int32 = read(MasterFd, Chunk, New IntPtr(Chunk.Length)).ToInt32
                If Got <= 0 Then
                    Thread.Sleep(10)
                    Continue Do
                End If
                Array.Copy(Chunk, 0, Report, Count, Got)
                Count += Got
            Loop
            LastReport = Report

            If Report(1) = &HAA AndAlso Report(2) = &H64 Then
                Unplug()
                Windows.NotifyDeviceChange(DBT_DEVICEREMOVECOMPLETE, Me)
                Thread.Sleep(1000)
                PlugIn()
                Windows.NotifyDeviceChange(DBT_DEVICEARRIVAL, Me)
            Else
                Answered += 1
                Dim Answer(ReportLength - 1) As Byte
                Dim Readings As UInt16() = {CUShort(Answered And &HFFFF), Vdd, VRef}
                For Index As Int32 = 0 To 2
                    Answer(2 + 2 * Index) = Readings(Index) >> 8
                    Answer(3 + 2 * Index) = Readings(Index) And &HFF
                Next
                write(MasterFd, Answer, New IntPtr(Answer.Length))
            End If
        Loop
    End Sub

End Class
