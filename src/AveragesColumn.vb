''' <summary>
''' Holds a family name, a given name and a mark kept as text, with an empty constructor plus a full
''' one; ToString lists the three on separate lines.
''' </summary>
Public Class AveragesColumn
    Public Property FamilyName As String = ""
    Public Property GivenName As String = ""
    Public Property Mark As String = ""

    Public Overrides Function ToString() As String
        Return "FamilyName: " & FamilyName & vbCrLf & "GivenName: " & GivenName & vbCrLf & "Mark: " & Mark.ToString & vbCrLf
    End Function

    Public Sub New()
    End Sub

    Public Sub New(familyName As String, givenName As String, mark As String)
        Me.FamilyName = familyName
        Me.GivenName = givenName
        Me.Mark = mark
    End Sub

End Class
