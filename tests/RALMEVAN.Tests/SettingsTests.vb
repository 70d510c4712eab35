''' <summary>
''' The settings file RALMEVAN.ini in the home folder: Startup loads it (LoadOptions) and Exit
''' saves it (SaveOptions). WPF raises those two events, so the test calls the two steps.
''' </summary>
<Collection("Program")>
Public Class SettingsTests
    Private ReadOnly Program As ProgramFixture

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
    End Sub

    Private Shared Function Run(Name As String) As Object
        Return GetType(RALMEVAN.Application).GetMethod(Name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(System.Windows.Application.Current, Nothing)
    End Function

    <Fact>
    Public Sub ABrokenSettingsFileGivesDefaultsAndIsReplacedOnExit()
        Dim Saved As ProgramOptions = Options
        Try
            File.WriteAllText(Program.Home & "RALMEVAN.ini", "<ProgramOptions><FTPUsername>")
            Options = CType(Run("LoadOptions"), ProgramOptions)
            Assert.Equal("", Options.FTPUsername)
            ' The broken file is closed again, or Exit could not write it.
            File.Open(Program.Home & "RALMEVAN.ini", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()

            Options.FTPUsername = "teacher"
            Options.FTPPassword = "secret"
            Run("SaveOptions")
            Options = CType(Run("LoadOptions"), ProgramOptions)
            Assert.Equal("teacher", Options.FTPUsername)
            Assert.Equal("secret", Options.FTPPassword)
        Finally
            Options = Saved
        End Try
    End Sub
End Class
