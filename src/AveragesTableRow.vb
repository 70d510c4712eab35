''' <summary>
''' Groups an assessment number, two name parts and a list of mark strings; ToString pads each
''' mark's index to the width of the largest, e.g. 12 marks give width Floor(Log10 11)+1 = 2, so
''' lines run 00 to 11.
''' </summary>
Public Class AveragesTableRow
    Public Property Assessment As Integer = 0
    Public Property FamilyName As String = ""
    Public Property GivenName As String = ""
    Public Property Marks As List(Of String) = New List(Of String)

    Public Overrides Function ToString() As String
        Dim MyZeros As String = "0"
        Dim myret As String = "Assessment: " & Assessment.ToString & vbCrLf & "FamilyName: " & FamilyName & vbCrLf & "GivenName: " & GivenName & vbCrLf & "Marks:" & vbCrLf
        Dim MyInt As Integer
        If Marks.Count > 1 Then MyZeros = StrDup(1 + CInt(Math.Floor(Math.Log10(Marks.Count - 1))), "0")
        For MyInt = 0 To Marks.Count - 1
            myret &= "  " & Format(MyInt, MyZeros) & ": " & Marks(MyInt) & vbCrLf
        Next
        Return myret
    End Function

End Class
