Module Startup
    <STAThread>
    Sub Main()
        Dim Arguments As String() = Environment.GetCommandLineArgs
        ' Element 0 is the executable path, so any extra argument selects console mode instead of
        ' the window.
        If Arguments.Length > 1 Then
            ' Gives the process a console so ConsoleMain's Write and ReadLine calls have somewhere
            ' to go.
            AllocConsole()
            ConsoleMain(Arguments)
        Else
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(New Project())
        End If
    End Sub
    Public Sub ConsoleMain(ByVal Arguments As String())
        Dim Pause As Boolean = False
        For I As Integer = 1 To Arguments.Length - 1
            ' Only the text before the first "=" is matched, so "-pause=anything" also sets Pause.
            Dim Params As String() = Arguments(I).Split("="c)
            Select Case Params(0)
                Case "-pause"
                    Pause = True
            End Select
        Next
        If Pause = True Then
            Console.WriteLine()
            Console.Write("Press ENTER to continue")
            Console.ReadLine()
        End If
    End Sub
    Public Declare Auto Function AllocConsole Lib "kernel32.dll" () As Boolean
End Module
