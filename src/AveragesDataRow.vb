''' <summary>
''' Carries AvDouble, AvString and IDForSerialisation, defaulting to zero or empty, with a
''' parameterless constructor alongside the full one; ToString prints each field on its own
''' CRLF-terminated line.
''' </summary>
<Serializable()>
Public Class AveragesDataRow
    Public Property AvDouble As Double = 0
    Public Property AvString As String = ""
    Public Property IDForSerialisation As String = ""

    Public Overrides Function ToString() As String
        Return "AvDouble: " & AvDouble.ToString & vbCrLf & "AvString: " & AvString & vbCrLf & "IDForSerialisation: " & IDForSerialisation & vbCrLf
    End Function

    Public Sub New()
    End Sub

    Public Sub New(avDouble As Double, avString As String, iDForSerialisation As String)
        Me.AvDouble = avDouble
        Me.AvString = avString
        Me.IDForSerialisation = iDForSerialisation
    End Sub

End Class
