''' <summary>
''' 
''' </summary>
''' <remarks>
''' List specific for RALMEVAN
''' </remarks>
<Serializable()> Public Class QuestionData
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Answers is held by reference, as are the other lists in this class. toString and the
    ''' &lt;&gt; operator both treat index 0 as the right answer and every later index as a wrong
    ''' answer, so the right answer must stay first.
    ''' </summary>
    Private AnswersValue As List(Of String) = Nothing
    Private CategoryValue As List(Of String) = Nothing
    Private EnabledValue As Boolean = False
    ''' <summary>
    ''' HasErrors starts True, so a new instance reports errors until something sets it to False.
    ''' </summary>
    Private HasErrorsValue As Boolean = True
    Private IdForSerialisationValue As String = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so Level starts at 0.
    ''' </summary>
    Private LevelValue As Integer = Nothing
    Private QuestionValue As String = Nothing

    Public Property Answers As List(Of String)
        Get
            Return AnswersValue
        End Get
        Set(ByVal value As List(Of String))
            ' The change test fires when exactly one side is Nothing, or when both are set and
            ' Equals returns False. List(Of String) does not override Equals, so this compares
            ' references. Adding or removing items on the current list raises no PropertyChanged;
            ' only assigning a different list instance does.
            If (IsNothing(AnswersValue) <> IsNothing(value) OrElse
            (IsNothing(AnswersValue) = False AndAlso IsNothing(value) = False AndAlso AnswersValue.Equals(value) = False)) Then
                AnswersValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Category As List(Of String)
        Get
            Return CategoryValue
        End Get
        Set(ByVal value As List(Of String))
            If (IsNothing(CategoryValue) <> IsNothing(value) OrElse
            (IsNothing(CategoryValue) = False AndAlso IsNothing(value) = False AndAlso CategoryValue.Equals(value) = False)) Then
                CategoryValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property
    Public Property Enabled As Boolean
        Get
            Return EnabledValue
        End Get
        Set(ByVal value As Boolean)
            If EnabledValue <> value Then
                EnabledValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property HasErrors As Boolean
        Get
            Return HasErrorsValue
        End Get
        Set(ByVal value As Boolean)
            If HasErrorsValue <> value Then
                HasErrorsValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property IDForSerialisation As String
        Get
            Return IdForSerialisationValue
        End Get
        Set(ByVal value As String)
            ' Visual Basic string <> treats Nothing and "" as equal. Switching between them
            ' therefore neither stores the new value nor raises the event.
            If IdForSerialisationValue <> value Then
                IdForSerialisationValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Level As Integer
        Get
            Return LevelValue
        End Get
        Set(ByVal value As Integer)
            If LevelValue <> value Then
                LevelValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Question As String
        Get
            Return QuestionValue
        End Get
        Set(ByVal value As String)
            If QuestionValue <> value Then
                QuestionValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="QuestionData"/> class.
    ''' </summary>
    ''' <remarks>
    ''' This parameter less constructor is needed when this class is serialized with DataContractSerializer for the array. 
    ''' Altough this parameterless constructor doesnt set the bindings in the XAML correctly, it it is necessary without the Progam crasches.
    ''' </remarks>
    Public Sub New()
        MyBase.New()
        ' Each property is assigned its own backing field's value, so every setter guard sees no
        ' change. No PropertyChanged is raised, and the field initializers stay in effect:
        ' HasErrors is True, Level is 0, and the rest are Nothing or False.
        Answers = AnswersValue
        Category = CategoryValue
        Enabled = EnabledValue
        HasErrors = HasErrorsValue
        IDForSerialisation = IdForSerialisationValue
        Level = LevelValue
        Question = QuestionValue
    End Sub
    ''' <summary>
    ''' Copy constructor
    ''' </summary>
    ''' <param name="q">The q.</param>
    Public Sub New(ByVal q As QuestionData)
        MyBase.New()
        ' New lists are built and filled item by item, so later list edits on either object do not
        ' reach the other. q, q.Answers and q.Category must all be non-null, because the loops
        ' iterate them directly.
        Answers = New List(Of String)
        For Each A As String In q.Answers
            Answers.Add(A)
        Next
        Category = New List(Of String)
        For Each c As String In q.Category
            Category.Add(c)
        Next
        Enabled = q.Enabled
        HasErrors = q.HasErrors
        IDForSerialisation = q.IDForSerialisation
        Level = q.Level
        Question = q.Question
    End Sub

    Public Sub New(ByVal answers As List(Of String), category As List(Of String), enabled As Boolean, hasErrors As Boolean, iDForSerialisation As String, level As Integer, question As String)
        ' The passed lists are copied the same way, so the caller keeps ownership of its own
        ' lists. The answers and category arguments must be non-null.
        Me.Answers = New List(Of String)
        For Each A As String In answers
            Me.Answers.Add(A)
        Next
        Me.Category = New List(Of String)
        For Each c As String In category
            Me.Category.Add(c)
        Next
        Me.Enabled = enabled
        Me.HasErrors = hasErrors
        Me.IDForSerialisation = iDForSerialisation
        Me.Level = level
        Me.Question = question
    End Sub

    Public Overrides Function toString() As String
        'Category
        Dim TextExt As String = "Category: "
        ' Each category is followed by " / ". For example, {"Math","Algebra"} becomes "Category:
        ' Math / Algebra / " before the trim below. With Nothing or an empty list, only "Category:
        ' " remains.
        If Not IsNothing(Category) Then
            For I = 0 To Category.Count - 1
                TextExt = TextExt & Category(I) & " / "
            Next I
        End If
        ' This removes the three-character separator left by the last loop pass. The result
        ' becomes "Category: Math / Algebra".
        If TextExt.EndsWith(" / ") Then
            TextExt = Left(TextExt, Len(TextExt) - 3)
        End If

        TextExt = TextExt & vbCrLf &
            "Enabled: " & Enabled.ToString & vbCrLf &
            "HasErrors: " & HasErrors.ToString & vbCrLf &
            "IDForSerialisation: " & IDForSerialisation & vbCrLf &
            "Level: " & Level.ToString & vbCrLf &
            "Question: " & Question & vbCrLf
        ' Answers {"4","3","5"} produce one "RightAnswer: 4" line, then "WrongAnswer: 3" and
        ' "WrongAnswer: 5". When Answers is Nothing, no answer lines are written.
        If Not IsNothing(Answers) Then
            If Answers.Count > 0 Then
                TextExt = TextExt & "RightAnswer: " & Answers(0) & vbCrLf
            End If
            If Answers.Count > 1 Then
                For I = 1 To Answers.Count - 1
                    TextExt = TextExt & "WrongAnswer: " & Answers(I) & vbCrLf
                Next I
            End If
        End If
        Return TextExt
    End Function

    Public Shared Operator =(ByVal Q1 As QuestionData, ByVal Q2 As QuestionData) As Boolean
        ' = is the exact negation of <>, so the two operators can never disagree. Visual Basic
        ' requires them to be declared as a pair.
        Return Not Q1 <> Q2
    End Operator

    ''' <summary>
    ''' two questions are different, if the text of question or answers have been changed,
    ''' Deleted or inserted: The order doesnt matter
    ''' </summary>
    ''' <param name="Q1">The q1.</param>
    ''' <param name="Q2">The q2.</param>
    ''' <returns></returns>
    Public Shared Operator <>(ByVal Q1 As QuestionData, ByVal Q2 As QuestionData) As Boolean
        ' Only Question and Answers are compared; Category, Enabled, HasErrors, IDForSerialisation
        ' and Level are ignored. Both operands and their Answers lists must be non-null. The first
        ' answer must match by position, and the rest only by membership both ways. So
        ' {"a","b","c"} equals {"a","c","b"}, while {"a","b"} differs from {"b","a"}. Duplicates
        ' are not counted: {"a","a","b"} equals {"a","b","b"}, because the counts and memberships
        ' agree.
        If Q1.Question <> Q2.Question Then Return True
        If Q1.Answers.Count <> Q2.Answers.Count Then Return True
        If Q1.Answers.Count > 0 Then
            If Q1.Answers(0) <> Q2.Answers(0) Then Return True
        End If
        For Each A As String In Q1.Answers
            If Q2.Answers.Contains(A) = False Then Return True
        Next
        For Each A As String In Q2.Answers
            If Q1.Answers.Contains(A) = False Then Return True
        Next
        Return False
    End Operator

    ''' <summary>
    ''' Occurs when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies the property changed.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
        ' No caller in this class passes a name, so listeners always get a null property name.
        ' Data binding treats a null name as meaning all properties changed.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
