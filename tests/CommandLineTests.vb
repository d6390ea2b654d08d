Imports Project

Public Class CommandLineTests

    ''' <summary>
    ''' -pause (also -pause=...) prompts and reads one line; any other option returns at once.
    ''' </summary>
    <Fact>
    Public Sub PauseOptionWaitsForEnter()
        ' Console input and output are process-wide, so both are saved here and restored in
        ' Finally. Otherwise later tests would read from and write into these string streams.
        Dim SavedIn As TextReader = Console.In
        Dim SavedOut As TextWriter = Console.Out
        Try
            For Each PauseOption As String In {"-pause", "-pause=yes"}
                ' An empty first line followed by "unread" shows that exactly one line is
                ' consumed, because the rest must still be readable afterwards.
                Dim Input As New StringReader(Environment.NewLine & "unread")
                Dim Output As New StringWriter()
                Console.SetIn(Input)
                Console.SetOut(Output)
                Startup.ConsoleMain({"Project.exe", PauseOption})
                ' The prompt follows a newline and has no newline of its own.
                Assert.Equal(Environment.NewLine & "Press ENTER to continue", Output.ToString())
                Assert.Equal("unread", Input.ReadToEnd())
            Next

            ' A non-pause option must leave the output empty and leave all of the input unread.
            Dim OtherInput As New StringReader("unread")
            Dim OtherOutput As New StringWriter()
            Console.SetIn(OtherInput)
            Console.SetOut(OtherOutput)
            Startup.ConsoleMain({"Project.exe", "-other"})
            Assert.Equal("", OtherOutput.ToString())
            Assert.Equal("unread", OtherInput.ReadToEnd())
        Finally
            Console.SetIn(SavedIn)
            Console.SetOut(SavedOut)
        End Try
    End Sub

End Class
