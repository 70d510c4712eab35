' Runs the application's startup and exit. At startup it calls DictInit, loads ProgramOptions from
' an XML file in the home folder, checks the stored registration and repairs an invalid
' start-of-year date. It then lets command-line switches override options and turns the asset and
' course folders into absolute paths. At exit the shared Options object is written back to the
' same file, and passwords are decrypted after loading and encrypted just before saving.
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xml.Serialization

Public Class Application
    ''' <summary>
    ''' Holds the working directory at launch; startup adds a trailing backslash so file names can
    ''' be appended directly.
    ''' </summary>
    Public HomePath As String = System.Environment.CurrentDirectory
    ''' <summary>
    ''' Built as Major.Minor.Build; startup appends "demo" when the registration check fails.
    ''' </summary>
    Public Version As String = Format(My.Application.Info.Version.Major) & "." & Format(My.Application.Info.Version.Minor) & "." & Format(My.Application.Info.Version.Build)

    ''' <summary>
    ''' Expands a path against the current directory and ensures a trailing backslash, e.g. "assets"
    ''' under C:\work becomes "C:\work\assets\"; an unparsable path or a missing folder gives "".
    ''' </summary>
    Private Function AbsolutePath(GivenPath As String) As String
        Try
            GivenPath = Path.GetFullPath(GivenPath)
            If Not GivenPath.EndsWith("\") Then GivenPath &= "\"
        Catch ex As Exception
            GivenPath = ""
        End Try
        If Directory.Exists(GivenPath) Then Return GivenPath
        Return ""
    End Function

    ''' <summary>
    ''' Any failure, such as a missing file or malformed XML, beeps and falls back to a default
    ''' ProgramOptions, so startup always receives an object.
    ''' </summary>
    Private Function LoadOptions() As ProgramOptions
        Dim MyStreamReader As StreamReader = Nothing
        Try
            Dim MyXmlSerializer As New XmlSerializer(GetType(ProgramOptions))
            MyStreamReader = New StreamReader(My.Application.HomePath & "RALMEVAN.ini")
            Dim MyObject As ProgramOptions
            MyObject = CType(MyXmlSerializer.Deserialize(MyStreamReader), ProgramOptions)
            MyStreamReader.Close()
            ' Passwords sit encrypted in the file and are decrypted here, matching the encryption
            ' SaveOptions applies on the way out.
            MyObject.FTPPassword = Decrypt(MyObject.FTPPassword, "")
            MyObject.UserPassword = Decrypt(MyObject.UserPassword, "")
            Return MyObject
        Catch ex As Exception
            If MyStreamReader IsNot Nothing Then MyStreamReader.Close()
            Beep()
            Return New ProgramOptions
        End Try
    End Function

    ''' <summary>
    ''' Encrypts the two passwords in place on the shared Options before serialising, so it belongs
    ''' at the end of the run, after which Options no longer holds them decrypted.
    ''' </summary>
    Private Sub SaveOptions()
        Options.FTPPassword = Encrypt(Options.FTPPassword, "")
        Options.UserPassword = Encrypt(Options.UserPassword, "")
        Try
            Dim MyXmlSerializer As New XmlSerializer(GetType(ProgramOptions))
            Dim MyStreamWriter As New StreamWriter(My.Application.HomePath & "RALMEVAN.ini")
            MyXmlSerializer.Serialize(MyStreamWriter, Options)
            MyStreamWriter.Close()
        Catch ex As Exception
            Beep()
        End Try
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        SaveOptions()
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim myParams(), MyParam, CommandLine As String
        Dim i, MyPos As Integer
        CommandLine = ""
        DictInit()
        ' Must precede LoadOptions, which builds the file path by plain concatenation onto
        ' HomePath.
        If Not HomePath.EndsWith("\") Then HomePath &= "\"
        Options = LoadOptions()
        ' A saved true value from an earlier run is discarded here.
        Options.TCPServerStarted = False
        ' Registration is valid only if name and address are present and the stored password,
        ' decrypted using the address, equals the user name; otherwise the user fields are
        ' cleared.
        If String.IsNullOrEmpty(Options.UserName) OrElse
               String.IsNullOrEmpty(Options.UserAddress) OrElse
               Decrypt(Options.UserPassword, Options.UserAddress) <> Options.UserName Then
            Options.UserAddress = ""
            Options.UserName = ""
            Options.UserPassword = ""
            ' The EndsWith test keeps "demo" from being appended twice.
            If Not Version.EndsWith("demo") Then Version &= "demo"
        End If
        Try
            ' BeginningOfYear is probed as month X and day Y in 1970; an impossible pair such as
            ' (2, 30) throws and resets it to 15 September.
            MyPos = New Date(1970, Options.BeginningOfYear.X, Options.BeginningOfYear.Y).Day
        Catch ex As Exception
            Options.BeginningOfYear = New System.Drawing.Point(9, 15)
        End Try

        ' Arguments are rejoined and split on "/", so a value may contain spaces, e.g.
        ' "/course:C:\My" and "Docs" become "/course:C:\My Docs".
        For Each arg As String In e.Args : CommandLine &= " " & arg : Next
        myParams = Trim(CommandLine).Split(New String() {"/"}, StringSplitOptions.RemoveEmptyEntries)
        For i = 0 To myParams.Count - 1
            myParams(i) = "/" & Trim(myParams(i)).Replace("%20", " ").Replace("""", "")
        Next
        For Each MyParam In myParams
            ' Switch names match case-insensitively while values keep their case; Mid is 1-based,
            ' so 9 starts right after "/assets:".
            If MyParam.ToLowerInvariant.StartsWith("/assets:") Then Options.PathAssets = Mid(MyParam, 9)
            If MyParam.ToLowerInvariant.StartsWith("/course:") Then Options.PathCourse = Mid(MyParam, 9)
            If MyParam.ToLowerInvariant = "/language:en" Then Options.Language = "EN"
            If MyParam.ToLowerInvariant = "/language:it" Then Options.Language = "IT"
            If MyParam.ToLowerInvariant.StartsWith("/marks:") Then
                Dim MyMarks() As String
                ' Expects four strictly increasing values, the first non-negative, with comma or
                ' point decimals, e.g. "/marks:0;4,5;6;10"; anything else leaves the defaults
                ' untouched.
                MyMarks = Split(Mid(MyParam, 8).Replace(",", "."), ";")
                If Not IsNothing(MyMarks) _
                            AndAlso MyMarks.Count = 4 AndAlso
                            Val(MyMarks(0)) >= 0 AndAlso
                            Val(MyMarks(1)) > Val(MyMarks(0)) AndAlso
                            Val(MyMarks(2)) > Val(MyMarks(1)) AndAlso
                            Val(MyMarks(3)) > Val(MyMarks(2)) Then
                    For i = 0 To MyMarks.Count - 1
                        Options.DefaultMarks(i) = Val(MyMarks(i))
                    Next
                End If
            End If
            ' A step is accepted only when positive.
            If MyParam.ToLowerInvariant.StartsWith("/marksstep:") AndAlso Val(Mid(MyParam, 12).Replace(",", ".")) > 0 Then Options.DefaultMarksStep = Val(Mid(MyParam, 12).Replace(",", "."))
            If MyParam.ToLowerInvariant.StartsWith("/subject:") Then Options.Subject = Mid(MyParam, 10)
        Next
        ' Folders that do not exist end up as "".
        Options.PathAssets = AbsolutePath(Options.PathAssets)
        Options.PathCourse = AbsolutePath(Options.PathCourse)
    End Sub

End Class
