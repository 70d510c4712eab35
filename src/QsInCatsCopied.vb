''' <summary>
''' Records a category, an ID and an integer Used count, set only through the constructor; ToString
''' lists all three on separate lines.
''' </summary>
Public Class QsInCatsCopied
    Public Property Category As String
    Public Property ID As String
    Public Property Used As Integer

    Public Overrides Function ToString() As String
        Return "Category: " & Category & vbCrLf & "ID: " & ID & vbCrLf & "Used: " & Used.ToString & vbCrLf
    End Function

    Public Sub New(category As String, iD As String, used As Integer)
        Me.Category = category
        Me.ID = iD
        Me.Used = used
    End Sub

End Class
