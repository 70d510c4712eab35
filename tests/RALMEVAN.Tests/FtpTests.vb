Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Joining the "Program" collection gives each test the shared ProgramFixture, and xUnit runs the
''' tests of one collection one at a time, which matters because every test here changes the shared
''' Options.
''' </summary>
<Collection("Program")>
Public Class FtpTests
    Implements IDisposable

    ''' <summary>
    ''' The folder that the FTP server serves as its root, with a new GUID for each test instance;
    ''' Dispose deletes it with everything uploaded into it.
    ''' </summary>
    Private ReadOnly Served As String
    Private ReadOnly Server As Process
    ''' <summary>
    ''' Field initializers run before the constructor body, so these are the Options values from
    ''' before the constructor overwrites them, and Dispose puts them back.
    ''' </summary>
    Private ReadOnly Saved As String() = {Options.FTPUsername, Options.FTPPassword, Options.FTPESCVPath, Options.PathCourse}

    ''' <summary>
    ''' A local FTP server (Debian's pyftpdlib) on a free port of 127.0.0.1, serving a folder of
    ''' its own, with the settings' user and password; the settings' remote path points at it.
    ''' </summary>
    Public Sub New(Program As ProgramFixture)
        Served = Program.Home & "Ftp" & Guid.NewGuid.ToString("N") & "\"
        Directory.CreateDirectory(Served)
        ' Binding to port 0 lets the system pick a free port, and stopping the listener again
        ' leaves that port for the server to bind.
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Options.FTPUsername = "teacher"
        Options.FTPPassword = "s3cret"
        ' The trailing "/" lets the tests append folder and file names straight to the remote
        ' path.
        Options.FTPESCVPath = "ftp://127.0.0.1:" & Port & "/"
        ' The user and password match the Options set just above, the folder is made absolute, and
        ' -w allows writing so that mkdir, put and delete can succeed.
        Dim Start As New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -w -u teacher -P s3cret -d """ & Path.GetFullPath(Served) & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Server = Process.Start(Start)
        ' Reading the redirected output and error streams asynchronously keeps both pipes drained,
        ' so the server cannot stall on a full pipe.
        Server.BeginOutputReadLine()
        Server.BeginErrorReadLine()
        Dim Deadline As Date = Now.AddSeconds(10)
        Do
            Try
                ' Opening and closing a connection only proves that the server now listens.
                Using Client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < Deadline AndAlso Not Server.HasExited
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
        ' The process must be gone before its served folder is deleted below.
        Server.WaitForExit()
        Options.FTPUsername = Saved(0)
        Options.FTPPassword = Saved(1)
        Options.FTPESCVPath = Saved(2)
        Options.PathCourse = Saved(3)
        Directory.Delete(Served, True)
    End Sub

    <Fact>
    Public Sub PublishingMakesFoldersAndPutsGetsAndDeletesFiles()
        ' The URLs as PublishTest_Click builds them (MainWindow.18.xaml.vb:86-103).
        Options.PathCourse = Served & "Local\Algebra\"
        Directory.CreateDirectory(Options.PathCourse & "ESCVtest 1.01")
        File.WriteAllText(Options.PathCourse & "ESCVtest 1.01\Report.pdf", "%PDF-1.4 report")
        Dim Course As String = Options.FTPESCVPath & DirectoryName(Options.PathCourse)

        ' The course folder comes first, because the test folder is made inside it.
        Assert.Equal("OK", FTPmkdir(Course))
        Assert.Equal("OK", FTPmkdir(Course & "/ESCVtest 1.01"))
        ' The checks read the served folder from disk, independently of the FTP calls under test.
        Assert.True(Directory.Exists(Served & "Algebra\ESCVtest 1.01"))
        Assert.Equal("OK", FTPput(Options.PathCourse & "ESCVtest 1.01\Report.pdf", Course & "/ESCVtest 1.01/Report.pdf", True))
        Assert.Equal("%PDF-1.4 report", File.ReadAllText(Served & "Algebra\ESCVtest 1.01\Report.pdf"))
        ' FTPget returns a two-element array: the status, then the file's text.
        Assert.Equal({"OK", "%PDF-1.4 report"}, FTPget(Course & "/ESCVtest 1.01/Report.pdf", True))
        Assert.Equal("OK", FTPdel(Course & "/ESCVtest 1.01/Report.pdf"))
        Assert.False(File.Exists(Served & "Algebra\ESCVtest 1.01\Report.pdf"))
    End Sub

    <Fact>
    Public Sub AWrongPasswordGivesTheErrorText()
        ' Trial.txt sits in the server's root, so its URL is FTPESCVPath & "Trial.txt".
        File.WriteAllText(Served & "Trial.txt", "trial")
        Options.FTPPassword = "wrong"

        ' 530 is the FTP "not logged in" reply; the failure comes back as text, not as an
        ' exception.
        Assert.Contains("530", FTPput(Served & "Trial.txt", Options.FTPESCVPath & "Copy.txt", True))
        Dim Got As String() = FTPget(Options.FTPESCVPath & "Trial.txt", True)
        Assert.Contains("530", Got(0))
        Assert.Equal("", Got(1))
        Assert.False(File.Exists(Served & "Copy.txt"))
        Assert.True(File.Exists(Served & "Trial.txt"))

        ' The settings window's check (winFTPSettings.Verify_Click) logs in with the typed login,
        ' not the saved one.
        Dim Typed As New NetworkCredential("teacher", "s3cret")
        ' With a credential passed in, the wrong Options.FTPPassword plays no part.
        Assert.Equal("OK", FTPput(Served & "Trial.txt", Options.FTPESCVPath & "Copy.txt", True, Typed))
        Assert.Equal({"OK", "trial"}, FTPget(Options.FTPESCVPath & "Copy.txt", True, Typed))
        Assert.Equal("OK", FTPdel(Options.FTPESCVPath & "Copy.txt", Typed))
        Assert.False(File.Exists(Served & "Copy.txt"))
    End Sub
End Class
