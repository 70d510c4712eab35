''' <summary>
''' The program's modules read My.Application (HomePath, Version), so each test runs with the
''' program's own Application object, made once, on the stand-in of WPF, in a folder of its own.
''' </summary>
Public Class ProgramFixture
    Public ReadOnly Home As String

    Public Sub New()
        Home = Path.Combine(Path.GetTempPath(), "RALMEVAN.Tests." & Guid.NewGuid.ToString("N")) & "\"
        Directory.CreateDirectory(Home)
        If System.Windows.Application.Current Is Nothing Then
            Dim App As New RALMEVAN.Application()
        End If
        CType(System.Windows.Application.Current, RALMEVAN.Application).HomePath = Home
        If DictIT.Count = 0 Then DictInit()
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
