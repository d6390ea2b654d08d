Imports System.Reflection
Imports System.Windows.Forms
Imports Project
Imports WindowsStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The form as Startup runs it, against the stand-in for Windows and the device.
''' </summary>
Public Class FormTests

    ''' <summary>
    ''' This is the device object whose Answered count and LastReport the tests read to see the
    ''' exchanges the form performs.
    ''' </summary>
    Private ReadOnly Device As Device

    ''' <summary>
    ''' xUnit builds a new instance for each test, so StandIn.Install runs before every test.
    ''' Assembly-wide parallelization is off because the console, environment variables and Windows
    ''' are shared.
    ''' </summary>
    Public Sub New()
        StandIn.Install()
        Device = Windows.ProjectDevice
    End Sub

    ''' <summary>
    ''' Polls Condition, pumping messages with Application.DoEvents so that timer ticks and calls
    ''' marshalled to the form run on this thread. It returns False once more than Milliseconds have
    ''' passed; with the default 5000 and 5 ms sleeps, that is roughly 1000 checks.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Milliseconds As Int32 = 5000) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If Watch.ElapsedMilliseconds > Milliseconds Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    Private Shared Sub Pump(ByVal Milliseconds As Int32)
        ' The condition is never true, so this always runs to the timeout. It acts as a delay that
        ' keeps messages flowing.
        WaitFor(Function() False, Milliseconds)
    End Sub

    Private Shared Function Field(ByVal Form As Project.Project, ByVal Name As String) As Object
        ' Reads a private instance field of the form by reflection. A misspelled name makes
        ' GetField return Nothing, so the GetValue call throws.
        Return GetType(Project.Project).GetField(Name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Form)
    End Function

    Private Shared Function ShowProject() As Project.Project
        Dim Form As New Project.Project()
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Private Shared Sub CloseProject(ByVal Form As Project.Project)
        ' Disabled mode, so the form's worker stops exchanging once its stream is closed.
        Form.RadioButton1.Checked = True
        Form.Close()
        Form.Dispose()
    End Sub

    ' Waits until no exchange has happened for a while.
    Private Sub Settle()
        ' Repeats 300 ms pumps until one passes with no change in Answered. It therefore takes at
        ' least 300 ms and has no upper bound while exchanges continue.
        Dim Count As Int32
        Do
            Count = Device.Answered
            Pump(300)
        Loop Until Device.Answered = Count
    End Sub

    <Fact>
    Public Sub LoadShowsTheDeviceDetails()
        Dim Form As Project.Project = ShowProject()
        Try
            ' On a connected load, every label shows the device's details and Button1 is enabled.
            Assert.Equal("Status: Connected", Form.LabelStatus.Text)
            Assert.Equal("Input Data Length: 64", Form.LabelInputDataLength.Text)
            Assert.Equal("Output Data Length: 64", Form.LabelOutputDataLength.Text)
            Assert.Equal("Version: 1.02", Form.LabelVersion.Text)
            Assert.Equal("Manufacturer: Project Maker", Form.LabelManufacturer.Text)
            Assert.Equal("Product: Project Device", Form.LabelProduct.Text)
            Assert.Equal("Serial: SN0001", Form.LabelSerial.Text)
            Assert.True(Form.Button1.Enabled)
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub LoadWithoutTheDeviceShowsNotAvailableUntilItArrives()
        ' This is a process-wide variable; Finally clears it so that later tests load with the
        ' device present.
        Environment.SetEnvironmentVariable("HIDSTANDIN_UNPLUGGED", "1")
        Dim Form As Project.Project = ShowProject()
        Try
            Assert.Equal("Status: Disconnected", Form.LabelStatus.Text)
            For Each Label As Label In {Form.LabelInputDataLength, Form.LabelOutputDataLength, Form.LabelVersion, Form.LabelManufacturer, Form.LabelProduct, Form.LabelSerial}
                Assert.EndsWith(": N/A", Label.Text)
            Next
            ' Manual mode would normally enable Button2 (see ModeButtonsEnableTheirControls), yet
            ' both buttons stay disabled while disconnected.
            Form.RadioButton2.Checked = True
            Assert.False(Form.Button1.Enabled)
            Assert.False(Form.Button2.Enabled)

            ' Found, but another program holds it: not connected, and searched again on arrival.
            Environment.SetEnvironmentVariable("HIDSTANDIN_UNPLUGGED", Nothing)
            Environment.SetEnvironmentVariable("HIDSTANDIN_HELD", "1")
            Windows.SendDeviceChange(Form, DeviceManagement.DBT_DEVICEARRIVAL, Device)
            Assert.Equal("Status: Disconnected", Form.LabelStatus.Text)
            Assert.False(Form.Button1.Enabled)

            Environment.SetEnvironmentVariable("HIDSTANDIN_HELD", Nothing)
            ' Button2 becomes enabled on connection because RadioButton2 is still checked from
            ' earlier in this test.
            Windows.SendDeviceChange(Form, DeviceManagement.DBT_DEVICEARRIVAL, Device)
            Assert.Equal("Status: Connected", Form.LabelStatus.Text)
            Assert.True(Form.Button2.Enabled)
        Finally
            Environment.SetEnvironmentVariable("HIDSTANDIN_UNPLUGGED", Nothing)
            Environment.SetEnvironmentVariable("HIDSTANDIN_HELD", Nothing)
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ModeButtonsEnableTheirControls()
        Dim Form As Project.Project = ShowProject()
        Try
            ' Button2, NumericUpDown1 and USBUpdateTimer for Disabled, Manual, Interval, Continuous.
            Dim Modes As RadioButton() = {Form.RadioButton1, Form.RadioButton2, Form.RadioButton3, Form.RadioButton4}
            ' There is one row per mode, in the order of Modes. For example, row 2 (Interval)
            ' enables NumericUpDown1 and the timer but not Button2.
            Dim Expected As Boolean(,) = {{False, False, False}, {True, False, False}, {False, True, True}, {False, True, False}}
            For Mode As Int32 = 0 To 3
                Modes(Mode).Checked = True
                Assert.Equal({Expected(Mode, 0), Expected(Mode, 1), Expected(Mode, 2)}, {Form.Button2.Enabled, Form.NumericUpDown1.Enabled, Form.USBUpdateTimer.Enabled})
            Next
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ManualExchangeSendsOneReportAndReadsTheAnswer()
        Dim Form As Project.Project = ShowProject()
        Try
            Form.RadioButton2.Checked = True
            ' Settling first ensures that Before excludes exchanges left over from the previous
            ' mode, so only the click's exchange is counted.
            Settle()
            Dim Before As Int32 = Device.Answered

            Form.Button2.PerformClick()
            ' After ADCIn reaches Before + 1, a further 300 ms pump confirms that the click
            ' produced no second exchange.
            Assert.True(WaitFor(Function() CInt(Field(Form, "ADCIn")) = Before + 1))
            Pump(300)
            Assert.Equal(Before + 1, Device.Answered)
            ' In a Windows HID output buffer, the first byte is the report ID, which is 0 here.
            Assert.Equal(New Byte() {0, &H55, &HFF, &HFF}, Device.LastReport.Take(4).ToArray)
            Assert.Equal(Device.Vdd, CUShort(Field(Form, "Vdd")))
            Assert.Equal(Device.VRef, CUShort(Field(Form, "VRefIn")))
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub IntervalModePollsOncePerPollTime()
        Dim Form As Project.Project = ShowProject()
        Try
            ' At 50 ms, one second of pumping would give about 20 ticks. The range 5 to 21 allows
            ' for late WinForms timer ticks and one extra tick at the boundary.
            Form.NumericUpDown1.Value = 50
            Assert.Equal(50, Form.USBUpdateTimer.Interval)
            Settle()
            Dim Before As Int32 = Device.Answered
            Pump(1000)
            Dim Exchanges As Int32 = Device.Answered - Before
            Assert.InRange(Exchanges, 5, 21)
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ContinuousModeExchangesBackToBack()
        Dim Form As Project.Project = ShowProject()
        Try
            ' With a 1000 ms interval, timer polling alone would give about one exchange in the
            ' pump. More than 50 therefore proves the exchanges run back to back.
            Form.NumericUpDown1.Value = 1000
            Form.RadioButton4.Checked = True
            Dim Before As Int32 = Device.Answered
            Pump(1000)
            Assert.True(Device.Answered - Before > 50)

            ' Switching to Disabled and then settling lets any exchange in flight finish. A quiet
            ' 300 ms afterwards shows the worker has stopped.
            Form.RadioButton1.Checked = True
            Settle()
            Before = Device.Answered
            Pump(300)
            Assert.Equal(Before, Device.Answered)
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub EnterBootloaderSendsTheRequestOnce()
        Dim Form As Project.Project = ShowProject()
        Try
            ' Disabled mode keeps polling from overwriting LastReport before the bootloader report
            ' is checked.
            Form.RadioButton1.Checked = True
            Settle()
            Form.Button1.PerformClick()
            Assert.True(WaitFor(Function() Form.LabelStatus.Text = "Status: Disconnected"))
            Assert.Equal(New Byte() {0, &HAA, &H64, &HFF}, Device.LastReport.Take(4).ToArray)

            ' The device returns, and a later manual exchange (byte 1 &H55) shows that the form
            ' reconnected fully.
            Assert.True(WaitFor(Function() Form.LabelStatus.Text = "Status: Connected"))
            Form.RadioButton2.Checked = True
            Form.Button2.PerformClick()
            Dim Before As Int32 = Device.Answered
            Assert.True(WaitFor(Function() Device.Answered > Before))
            Assert.Equal(&H55, Device.LastReport(1))
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub RemovalOfAnotherDeviceChangesNothing()
        Dim Form As Project.Project = ShowProject()
        Try
            ' A removal notice naming a different device must leave both the status and the open
            ' handle untouched.
            Windows.SendDeviceChange(Form, DeviceManagement.DBT_DEVICEREMOVECOMPLETE, Windows.OtherDevice)
            Assert.Equal("Status: Connected", Form.LabelStatus.Text)
            Assert.False(CType(Field(Form, "HIDHandle"), Microsoft.Win32.SafeHandles.SafeFileHandle).IsClosed)
        Finally
            CloseProject(Form)
        End Try
    End Sub

    <Fact>
    Public Sub CloseReleasesTheHandleAndTheNotifications()
        Dim Form As Project.Project = ShowProject()
        ' The window handle is taken before closing, because the registrations are matched by
        ' window and the window is gone after Dispose.
        Dim Window As IntPtr = Form.Handle
        Assert.Contains(Window, Windows.Registrations.Values)
        ' A reference to the SafeFileHandle is kept so that IsClosed can still be checked after
        ' the form is disposed.
        Dim Handle As Microsoft.Win32.SafeHandles.SafeFileHandle = Field(Form, "HIDHandle")
        CloseProject(Form)
        Assert.True(Handle.IsClosed)
        Assert.DoesNotContain(Window, Windows.Registrations.Values)
    End Sub

    <Fact>
    Public Sub ResizeKeepsTheRightEdgeOffsets()
        Dim Form As Project.Project = ShowProject()
        Try
            ' At a width of 500, both group boxes are 460 wide, 40 less than the form. The other
            ' numbers are the positions implied by the offsets the form keeps from its right edge.
            Form.Width = 500
            Assert.Equal({460, 460, 354, 329, 404, 298}, {Form.GroupBoxDeviceInformation.Width, Form.GroupBoxUSBCommunication.Width, Form.Button1.Left, Form.Button2.Left, Form.NumericUpDown1.Left, Form.Label6.Left})
        Finally
            CloseProject(Form)
        End Try
    End Sub

End Class
