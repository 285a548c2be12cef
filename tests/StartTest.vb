Public Class StartTest
    ''' <summary>
    ''' The program is started under mono from its output folder, as the README starts it.
    ''' </summary>
    <Fact>
    Public Sub ProgramKeepsRunningAfterStart()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim info As New ProcessStartInfo("mono", "VB2008Demo.exe") With {.WorkingDirectory = folder, .UseShellExecute = False}
        Using program As Process = Process.Start(info)
            Dim ended As Boolean = program.WaitForExit(4000)
            If Not ended Then program.Kill()
            Assert.False(ended, "the program ended at its start")
        End Using
    End Sub
End Class
