''' <summary>
''' The program's hidden string table. Its data is not part of this repository, so both tables
''' hold no entries (Nothing): a header of Nothing writes no header, and a Format pattern of
''' Nothing prints the plain number.
''' </summary>
Public Module ALStrings
    Public A_VB(36) As String
    Public S_VB(28) As String
End Module
