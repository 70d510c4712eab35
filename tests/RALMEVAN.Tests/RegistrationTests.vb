''' <summary>
''' The registration check is written inline in the program (Application.xaml.vb:83 and its
''' copies): registered only when UserName and UserAddress are non-empty and
''' Decrypt(UserPassword, UserAddress) = UserName. No test here makes a valid password.
''' </summary>
<Collection("Program")>
Public Class RegistrationTests
    Private ReadOnly Program As ProgramFixture

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
    End Sub

    <Fact>
    Public Sub WrongOrEmptyPasswordDoesNotGiveTheName()
        Const Name As String = "Ada Lovelace", Address As String = "ada@example.org"
        ' The checks rely on Decrypt returning, not throwing, for Base64 that is not a code:
        ' 8 bytes of zeros (bad padding), 3 bytes (not a whole block), and nothing at all.
        For Each Password In {"AAAAAAAAAAA=", "QUJD", "", "AAAAAAAAAAAAAAAAAAAAAA=="}
            Assert.NotEqual(Name, Decrypt(Password, Address))
        Next
        ' An empty password gives "", which equals an empty name: that is why the check first
        ' refuses an empty UserName or UserAddress.
        Assert.Equal("", Decrypt("", Address))
        Assert.Equal("", Decrypt("", ""))
    End Sub
End Class
