''' <summary>
''' 
''' </summary>
''' <remarks>
''' Not specific for RALMEVAN
''' </remarks>
<Serializable()> Public Class QuestionsInCategory

    ''' <summary>
    ''' These are plain fields with no change notification, unlike the other data classes. Bound
    ''' views are not told when Total or Used changes.
    ''' </summary>
    Private _CategoryWithLevel As String
    Private _Total As Integer
    Private _Used As Integer

    Public Property CategoryWithLevel As String
        Get
            Return _CategoryWithLevel
        End Get
        Set(ByVal value As String)
            _CategoryWithLevel = value
        End Set
    End Property

    Public Property Total As Integer
        Get
            Return _Total
        End Get
        Set(ByVal value As Integer)
            _Total = value
        End Set
    End Property

    Public Property Used As Integer
        Get
            Return _Used
        End Get
        Set(ByVal value As Integer)
            _Used = value
        End Set
    End Property

    Public Sub New()
        ' CategoryWithLevel starts as empty text rather than Nothing, and both counts start at 0.
        CategoryWithLevel = ""
        Total = 0
        Used = 0
    End Sub

    Public Sub New(ByVal categoryWithLevel As String, ByVal total As Integer, ByVal used As Integer)
        Me.CategoryWithLevel = categoryWithLevel
        Me.Total = total
        Me.Used = used
    End Sub

    Public Overrides Function ToString() As String
        ' Three labelled lines are returned, each ending in a line break, for example "Total: 10"
        ' and "Used: 4".
        Return "CategoryWithLevel: " & CategoryWithLevel &
            vbCrLf & "Total: " & Total.ToString &
            vbCrLf & "Used: " & Used.ToString &
            vbCrLf
    End Function

End Class
