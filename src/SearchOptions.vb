''' <summary>
''' Every option has a default, so a freshly constructed instance is usable without setting
''' anything; Text starts empty, not Nothing.
''' </summary>
Public Class SearchOptions
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A Text of Nothing prints as empty, since &amp; treats Nothing as an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _
            "Backward: " & Backward.ToString & vbCrLf _
            & "MatchCase: " & MatchCase.ToString & vbCrLf _
            & "Subtree: " & Subtree.ToString & vbCrLf _
            & "Text: " & Text & vbCrLf _
            & "Where: " & Where.ToString & vbCrLf _
            & "WholeText: " & WholeText.ToString & vbCrLf
    End Function

    'The direction in which to search.
    'True searches backward from the end point; that is, comparisons are 
    'performed from the end of the string toward the beginning of the string.
    Private _Backward As Boolean = False
    Public Property Backward As Boolean
        Get
            Return _Backward
        End Get
        Set(value As Boolean)
            _Backward = value
        End Set
    End Property

    'A Boolean value specifying case-sensitive matches.
    Private _MatchCase As Boolean = False
    Public Property MatchCase As Boolean
        Get
            Return _MatchCase
        End Get
        Set(value As Boolean)
            _MatchCase = value
        End Set
    End Property

    'If true, searches all the subnodes, subsubnodes, and so forth,
    'within the specified range.
    Private _Subtree As Boolean = False
    Public Property Subtree As Boolean
        Get
            Return _Subtree
        End Get
        Set(value As Boolean)
            _Subtree = value
        End Set
    End Property


    'Text      the text to be searched for.
    Private _Text As String = ""
    ''' <summary>
    ''' The setter accepts Nothing; only the initial value is guaranteed to be empty.
    ''' </summary>
    Public Property Text As String
        Get
            Return _Text
        End Get
        Set(value As String)
            _Text = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other options, Where has a non-zero default of 4, so a new SearchOptions does not
    ''' start at 0.
    ''' </summary>
    Private _Where As Integer = 4
    Public Property Where As Integer
        Get
            Return _Where
        End Get
        Set(value As Integer)
            _Where = value
        End Set
    End Property

    'Whole word(s) only. If true, searches for whole words (delimited by 
    'spaces or punctuation) that are equal to text. If false, searches 
    'for within larger words as well as whole words.
    Private _WholeText As Boolean = False
    Public Property WholeText As Boolean
        Get
            Return _WholeText
        End Get
        Set(value As Boolean)
            _WholeText = value
        End Set
    End Property
End Class
