''' <summary>
''' Sets L to it, then en, and checks what D returns for a known key and an unknown one, which must
''' also reach RALMEVAN.log under Program.Home.
''' </summary>
<Collection("Program")>
Public Class TranslationTests
    Private ReadOnly Program As ProgramFixture

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
    End Sub

    <Fact>
    Public Sub DTranslatesKnownKeysAndLogsUnknownOnes()
        L = it
        Assert.Equal("ESCVserver disconnesso.", D("ESCVserver offline."))
        L = en
        Assert.Equal("ESCVserver offline.", D("ESCVserver offline."))
        Assert.Equal("No such key, surely", D("No such key, surely"))
        ' The log is read right after D returns, so the entry must already be written by then.
        Assert.Contains("No such key, surely", File.ReadAllText(Program.Home & "RALMEVAN.log"))
    End Sub
End Class
