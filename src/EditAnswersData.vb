''' <summary>
''' Holds an ID, image height and test label, and renders them as readable text with one "Name:
''' value" line each.
''' </summary>
Public Class EditAnswersData
    ''' <summary>
    ''' Both numbers default to -1 until assigned.
    ''' </summary>
    Public Property ID As Integer = -1
    Public Property ImageHeight As Integer = -1
    Public Property TestLabel As String = ""

    Public Overrides Function ToString() As String
        ' Every line, the last included, ends in vbCrLf, so the result ends with a line break;
        ' unassigned numbers print as -1.
        Return "ID: " & ID.ToString & vbCrLf & "ImageHeight: " & ImageHeight.ToString & vbCrLf & "TestLabel: " & TestLabel & vbCrLf
    End Function

End Class
