Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

<Collection("Program")>
Public Class ServerTests
    Private ReadOnly Program As ProgramFixture

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
    End Sub

    ''' <summary>
    ''' Plays the device: one request per connection, the reply read until the server disconnects.
    ''' The server stops listening after each reply and listens anew, so a connection made in
    ''' between is refused or reset, and is made again.
    ''' </summary>
    Private Shared Function Ask(Request As String) As Byte()
        Dim Deadline As Date = Now.AddSeconds(10)
        Do
            Try
                ' Each attempt opens a new connection to whatever port Options.TCPPort holds at
                ' that moment.
                Using Client As New TcpClient("127.0.0.1", Options.TCPPort)
                    ' A reply that never ends then raises an IOException after 10 seconds instead
                    ' of hanging, and that exception is retried only until the deadline.
                    Client.ReceiveTimeout = 10000
                    Dim S As NetworkStream = Client.GetStream()
                    Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Request)
                    S.Write(Bytes, 0, Bytes.Length)
                    Using M As New MemoryStream
                        ' CopyTo returns only when the server closes the connection, so the
                        ' disconnect marks the end of the reply.
                        S.CopyTo(M)
                        Return M.ToArray
                    End Using
                End Using
            Catch ex As SocketException When Now < Deadline
                Thread.Sleep(50)
            Catch ex As IOException When Now < Deadline
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    Private Shared Function AskText(Request As String) As String
        ' Decoding as UTF-8 is what lets replies holding "à" or "é" match the expected strings.
        Return Encoding.UTF8.GetString(Ask(Request))
    End Function

    <Fact>
    Public Sub ESCVserverServesTheHTMLRootToTheDevice()
        ' TCPPort is kept as text so that all three values fit one array; Finally turns it back
        ' with CInt.
        Dim Saved As String() = {Options.TCPIPAddress, Options.TCPPort.ToString, Options.PathCourse}
        Dim Base As String = Program.Home & "Server" & Guid.NewGuid.ToString("N") & "\"
        Dim TestFolder As String = Base & "Root\Attività\ESCVtest 1.01\"
        Directory.CreateDirectory(TestFolder)
        ' NotACourse must not appear in "ls"; in this setup the only difference from Attività is
        ' the Attività.csv file inside it.
        Directory.CreateDirectory(Base & "Root\NotACourse")
        File.WriteAllText(Base & "Root\Attività\Attività.csv", "")
        File.WriteAllText(Base & "Root\Attività\Averages.html", "<p>Averages</p>")
        ' This file lies outside the served root, and "getaverages .." must refuse to reach it.
        File.WriteAllText(Base & "Averages.html", "<p>Outside the root</p>")
        File.WriteAllText(TestFolder & "TestData.json", "{""id"":""1.01""}")
        ' The accented title checks that non-ASCII text passes through the server unchanged.
        File.WriteAllText(TestFolder & "TestData.xml", "<TestData><Title>Frazioni, perché</Title></TestData>")
        Dim Png As Byte() = {137, 80, 78, 71, 13, 10, 26, 10, 0, 255}
        File.WriteAllBytes(TestFolder & "ID001.png", Png)
        Try
            ' A free port is found as in the FTP tests and stored in Options, which both the
            ' server and Ask read.
            Dim Free As New TcpListener(IPAddress.Loopback, 0)
            Free.Start()
            Options.TCPPort = CType(Free.LocalEndpoint, IPEndPoint).Port
            Free.Stop()
            Options.TCPIPAddress = "127.0.0.1"
            Options.PathCourse = Base & "Root\Attività\"
            ' As StartTCPServer does: a background thread, so the endless server does not keep the run alive.
            Dim Server As New Thread(AddressOf modRALMEVAN.ESCVserver) With {.IsBackground = True}
            ' The server must be started after Options is set, since it reads the address, port
            ' and course path from there.
            Server.Start()

            Assert.Equal("ESCVserver@127.0.0.1:" & Options.TCPPort & vbCrLf, AskText("info"))
            ' Mono joins the listed folders to the root's "\" with a "/", which the name keeps here.
            Assert.Equal("Attività" & vbCrLf, AskText("ls").TrimStart("/"c))
            Assert.Equal("ESCVtest 1.01" & vbCrLf, AskText("ls Attività"))
            ' Only the image is listed: the TestData.json and TestData.xml in the same folder are
            ' expected to be absent.
            Assert.Equal("ID001.png" & vbCrLf, AskText("ls Attività\ESCVtest 1.01"))
            Assert.Equal("{""id"":""1.01""}" & vbCrLf, AskText("gettestdata Attività\ESCVtest 1.01"))
            Assert.Equal("Frazioni, perché" & vbCrLf, AskText("gettesttitle Attività\ESCVtest 1.01"))
            Assert.Equal("<p>Averages</p>" & vbCrLf, AskText("getaverages Attività"))
            ' The image is compared byte for byte through Ask, because it is not text.
            Assert.Equal(Png, Ask("getimage Attività\ESCVtest 1.01\ID001.png"))

            Assert.Equal("Error: unknown command." & vbCrLf, AskText("put Attività"))
            Assert.Equal("Error: no Averages.html in ""..""." & vbCrLf, AskText("getaverages .."))
        Finally
            Options.TCPIPAddress = Saved(0)
            Options.TCPPort = CInt(Saved(1))
            Options.PathCourse = Saved(2)
            Directory.Delete(Base, True)
        End Try
    End Sub
End Class
