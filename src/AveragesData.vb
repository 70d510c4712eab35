''' <summary>
''' Holds an assessment number, family and given names and a list of marks, and renders them as
''' CRLF-separated lines with zero-padded mark indices.
''' </summary>
Public Class AveragesData

    Public Overrides Function ToString() As String
        Dim PadIndex As String = "0"
        Dim sb As String = _
            "Assessment: " & Me.Assessment.ToString & vbCrLf & _
            "FamilyName: " & Me.FamilyName & vbCrLf & _
            "GivenName: " & Me.GivenName & vbCrLf & _
            "Marks:" & vbCrLf

        If Me.Marks.Count > 1 Then
            ' Width is the digit count of the last index: 12 marks give last index 11, Log10 about
            ' 1.04, floor 1, plus 1, so "00"; with zero or one mark it stays "0".
            PadIndex = StrDup(1 + CInt(Math.Floor(Math.Log10(Me.Marks.Count - 1))), "0")
        End If
        For I As Integer = 0 To Me.Marks.Count - 1
            sb &= "  " & Format(I, PadIndex) & ": " & Me.Marks(I) & vbCrLf
        Next

        Return sb
    End Function

    Public Property Assessment As Integer = 0
    Public Property FamilyName As String = ""
    Public Property GivenName As String = ""
    Public Property Marks As New List(Of String)
End Class
