''' <summary>
''' 
''' </summary>
''' <remarks>
''' List specific for RALMEVAN
''' </remarks>
<Serializable()> Public Class QuestionnaireContents
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Counters and scores start at 0 and text fields at "", except Mark, which starts as Nothing.
    ''' </summary>
    Private ActualCompensationValue As Integer = 0
    ''' <summary>
    ''' AnswersOrder and QuestionsID start as empty lists rather than Nothing. toString relies on
    ''' this, because it reads their Count without a null check.
    ''' </summary>
    Private AnswersOrderValue As New List(Of String)
    Private AssessmentValue As Integer = 0
    Private GivenAnswersValue As String = ""
    Private IDValue As Integer = 0
    Private ManualMarkValue As Boolean = False
    Private MarkValue As String = Nothing
    Private NumberOfAnswersEmptyValue As Integer = 0
    Private NumberOfAnswersNOValue As Integer = 0
    Private NumberOfAnswersOKValue As Integer = 0
    Private PenaltyValue As Integer = 0
    Private PenaltyCauseValue As String = ""
    Private PointsValue As Integer = 0
    Private PointsEmptyValue As Integer = 0
    Private PointsMaxValue As Integer = 0
    Private PointsPassValue As Integer = 0
    Private QuestionsIDValue As New List(Of String)
    Private RightAnswersValue As String = ""
    Private StudentValue As StudentData = Nothing
    ''' <summary>
    ''' UseAsID starts at -1, unlike every other Integer field here, which starts at 0.
    ''' </summary>
    Private UseAsIDValue As Integer = -1

    Public Property ActualCompensation As Integer
        Get
            Return ActualCompensationValue
        End Get
        Set(ByVal value As Integer)
            If ActualCompensationValue <> value Then
                ActualCompensationValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property AnswersOrder As List(Of String)
        Get
            Return AnswersOrderValue
        End Get
        Set(ByVal value As List(Of String))
            ' This uses the same reference-based change test as the list properties in
            ' QuestionData. Editing the current list in place raises no PropertyChanged.
            If (IsNothing(AnswersOrderValue) <> IsNothing(value) OrElse
                (IsNothing(AnswersOrderValue) = False AndAlso IsNothing(value) = False AndAlso AnswersOrderValue.Equals(value) = False)) Then
                AnswersOrderValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Assessment As Integer
        Get
            Return AssessmentValue
        End Get
        Set(ByVal value As Integer)
            If AssessmentValue <> value Then
                AssessmentValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property GivenAnswers As String
        Get
            Return GivenAnswersValue
        End Get
        Set(ByVal value As String)
            If GivenAnswersValue <> value Then
                GivenAnswersValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property ID As Integer
        Get
            Return IDValue
        End Get
        Set(ByVal value As Integer)
            If IDValue <> value Then
                IDValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property ManualMark As Boolean
        Get
            Return ManualMarkValue
        End Get
        Set(ByVal value As Boolean)
            If ManualMarkValue <> value Then
                ManualMarkValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Mark As String
        Get
            Return MarkValue
        End Get
        Set(ByVal value As String)
            ' Under Visual Basic string comparison, Nothing and "" are equal. Setting Mark to ""
            ' on a new instance therefore stores nothing and raises nothing, so Mark stays
            ' Nothing.
            If MarkValue <> value Then
                MarkValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property NumberOfAnswersEmpty As Integer
        Get
            Return NumberOfAnswersEmptyValue
        End Get
        Set(ByVal value As Integer)
            If NumberOfAnswersEmptyValue <> value Then
                NumberOfAnswersEmptyValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property NumberOfAnswersNO As Integer
        Get
            Return NumberOfAnswersNOValue
        End Get
        Set(ByVal value As Integer)
            If NumberOfAnswersNOValue <> value Then
                NumberOfAnswersNOValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property NumberOfAnswersOK As Integer
        Get
            Return NumberOfAnswersOKValue
        End Get
        Set(ByVal value As Integer)
            If NumberOfAnswersOKValue <> value Then
                NumberOfAnswersOKValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Penalty As Integer
        Get
            Return PenaltyValue
        End Get
        Set(ByVal value As Integer)
            If PenaltyValue <> value Then
                PenaltyValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property PenaltyCause As String
        Get
            Return PenaltyCauseValue
        End Get
        Set(ByVal value As String)
            If PenaltyCauseValue <> value Then
                PenaltyCauseValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Points As Integer
        Get
            Return PointsValue
        End Get
        Set(ByVal value As Integer)
            If PointsValue <> value Then
                PointsValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property PointsEmpty As Integer
        Get
            Return PointsEmptyValue
        End Get
        Set(ByVal value As Integer)
            If PointsEmptyValue <> value Then
                PointsEmptyValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property PointsMax As Integer
        Get
            Return PointsMaxValue
        End Get
        Set(ByVal value As Integer)
            If PointsMaxValue <> value Then
                PointsMaxValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property PointsPass As Integer
        Get
            Return PointsPassValue
        End Get
        Set(ByVal value As Integer)
            If PointsPassValue <> value Then
                PointsPassValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property QuestionsID As List(Of String)
        Get
            Return QuestionsIDValue
        End Get
        Set(ByVal value As List(Of String))
            If (IsNothing(QuestionsIDValue) <> IsNothing(value) OrElse
            (IsNothing(QuestionsIDValue) = False AndAlso IsNothing(value) = False AndAlso QuestionsIDValue.Equals(value) = False)) Then
                QuestionsIDValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property RightAnswers As String
        Get
            Return RightAnswersValue
        End Get
        Set(ByVal value As String)
            If RightAnswersValue <> value Then
                RightAnswersValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Student As StudentData
        Get
            Return StudentValue
        End Get
        Set(ByVal value As StudentData)
            ' StudentData does not override Equals, so this compares references. Assigning a
            ' different StudentData with identical values still notifies. Edits made inside the
            ' current student raise that student's own PropertyChanged, not this one's.
            If (IsNothing(StudentValue) <> IsNothing(value) OrElse
            (IsNothing(StudentValue) = False AndAlso IsNothing(value) = False AndAlso StudentValue.Equals(value) = False)) Then
                StudentValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property UseAsID As Integer
        Get
            Return UseAsIDValue
        End Get
        Set(ByVal value As Integer)
            If UseAsIDValue <> value Then
                UseAsIDValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Overrides Function toString() As String
        ' The dump has one "Name: value" line per property, mostly in alphabetical order, but
        ' PointsPass is written before PointsMax.
        Dim Res As String = "ActualCompensation: " & ActualCompensation.ToString &
            vbCrLf & "AnswersOrder: "
        ' An empty AnswersOrder leaves only the label followed by a line break.
        If AnswersOrder.Count = 0 Then
            Res &= vbCrLf
        Else
            ' Pad is a run of zeros as long as the count has digits. A count of 12 formats as
            ' "12", giving "00" and indices 00 to 11. A count of 5 gives "0" and indices 0 to 4.
            Dim Pad As String = StrDup(Len(Format(AnswersOrder.Count, "")), "0")
            For I As Integer = 0 To AnswersOrder.Count - 1
                If I > 0 Then
                    ' Fourteen spaces is the length of "AnswersOrder: ", so every later entry
                    ' lines up under the first.
                    Res &= Space(14)
                End If
                ' With two entries "x" and "y", this gives "AnswersOrder: 0. x" followed by an
                ' indented "1. y".
                Res &= "" & Format(I, Pad) & ". " & AnswersOrder(I) & vbCrLf
            Next
        End If
        ' Mark goes through Format with "0.00". QuestionsID is shown only as its bracketed count,
        ' for example "[3]". The "  Student:" header is always written, even with no student.
        Res &= "Assessment: " & Assessment.ToString &
            vbCrLf & "GivenAnswers: " & GivenAnswers &
            vbCrLf & "ID: " & ID.ToString &
            vbCrLf & "ManualMark: " & ManualMark.ToString &
            vbCrLf & "Mark: " & Format(Mark, "0.00") &
            vbCrLf & "NumberOfAnswersEmpty: " & NumberOfAnswersEmpty.ToString &
            vbCrLf & "NumberOfAnswersNO: " & NumberOfAnswersNO.ToString &
            vbCrLf & "NumberOfAnswersOK: " & NumberOfAnswersOK.ToString &
            vbCrLf & "Penalty: " & Penalty.ToString &
            vbCrLf & "PenaltyCause: " & PenaltyCause &
            vbCrLf & "Points: " & Points.ToString &
            vbCrLf & "PointsEmpty: " & PointsEmpty.ToString &
            vbCrLf & "PointsPass: " & PointsPass.ToString &
            vbCrLf & "PointsMax: " & PointsMax.ToString &
            vbCrLf & "QuestionsID: [" & QuestionsID.Count.ToString & "]" &
            vbCrLf & "RightAnswers: " & RightAnswers &
            vbCrLf & "  Student:" & vbCrLf
        ' The student's lines are appended only when one is set. Otherwise the header is followed
        ' directly by the UseAsID line.
        If Not IsNothing(Student) Then
            Res &= Student.ToString & vbCrLf
        End If
        ' The final UseAsID line has no trailing line break.
        Res &= "UseAsID: " & UseAsID.ToString
        Return Res
    End Function

    Public Sub New()
        MyBase.New()
        ' Each property is assigned its own field's value, so every setter guard sees no change
        ' and no PropertyChanged is raised. The two list properties keep the exact list instances
        ' created by the field initializers.
        ActualCompensation = ActualCompensationValue
        AnswersOrder = AnswersOrderValue
        Assessment = AssessmentValue
        GivenAnswers = GivenAnswersValue
        ID = IDValue
        ManualMark = ManualMarkValue
        Mark = MarkValue
        NumberOfAnswersEmpty = NumberOfAnswersEmptyValue
        NumberOfAnswersNO = NumberOfAnswersNOValue
        NumberOfAnswersOK = NumberOfAnswersOKValue
        Penalty = PenaltyValue
        PenaltyCause = PenaltyCauseValue
        Points = PointsValue
        PointsEmpty = PointsEmptyValue
        PointsMax = PointsMaxValue
        PointsPass = PointsPassValue
        QuestionsID = QuestionsIDValue
        RightAnswers = RightAnswersValue
        Student = StudentValue
        UseAsID = UseAsIDValue
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies the property changed.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
        ' No caller passes a name, so the event always carries a null property name, which binding
        ' treats as all properties changed.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
