' Holds the settings and working state of one test: the marks scale, the questions and their
' categories, the students, the generated questionnaire contents and the flags that record
' progress. ToString turns this state into a readable multi-line summary in which collections
' appear only as counts.
Imports System.Collections.ObjectModel

<Serializable>
Public Class TestData

    ''' <summary>
    ''' Each entry is started with vbCrLf, so the first line has no leading break and the final
    ''' vbCrLf closes the last entry. Collections show only their Count, with some counts in
    ''' brackets and others bare.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s = "AddFrontMatter: " & AddFrontMatter.ToString()
        s += vbCrLf & "AssessLevel: " & AssessLevel.ToString()
        s += vbCrLf & "CategoryLengths: [" & CategoryLengths.Count.ToString() & "]"
        s += vbCrLf & "CategoryList: " & CategoryList.Count
        s += vbCrLf & "Contents: [" & Contents.Count.ToString() & "]"
        s += vbCrLf & "IgnoreLevels: " & IgnoreLevels.ToString()
        s += vbCrLf & "KeepCategoriesSeparate: " & KeepCategoriesSeparate.ToString()
        ' Each of the four marks goes through FormatMark with MarksStep and "0", while MarksStep
        ' itself is printed with plain ToString.
        s += vbCrLf & "MarkMin :" & FormatMark(MarkMin, MarksStep, "0")
        s += vbCrLf & "MarkEmpty :" & FormatMark(MarkEmpty, MarksStep, "0")
        s += vbCrLf & "MarkPass :" & FormatMark(MarkPass, MarksStep, "0")
        s += vbCrLf & "MarkMax :" & FormatMark(MarkMax, MarksStep, "0")
        s += vbCrLf & "MarksDistributionColumnsSpan: " & MarksDistributionColumnsSpan.ToString()
        s += vbCrLf & "MarksStep :" & MarksStep.ToString()
        s += vbCrLf & "MaxNumberOfAnswers: " & MaxNumberOfAnswers.ToString()
        s += vbCrLf & "NumberOfQuestions: " & NumberOfQuestions.ToString()
        s += vbCrLf & "NumberOfQuestionnairesToBeCreated: " & NumberOfQuestionnairesToBeCreated.ToString()
        s += vbCrLf & "NumberOfAnswers: " & NumberOfAnswers.ToString()
        s += vbCrLf & "QuestionnairesAssessed: " & QuestionnairesAssessed.ToString()
        s += vbCrLf & "QuestionnairesCreated: " & QuestionnairesCreated.ToString()
        s += vbCrLf & "Questions: [" & Questions.Count.ToString() & "]"
        s += vbCrLf & "SameQuestionsForEveryone: " & SameQuestionsForEveryone.ToString()
        s += vbCrLf & "Students: " & Students.Count
        ' Counts withdrawn students so that they can be shown next to the total. For example, 25
        ' students of whom 3 are withdrawn give "Students: 25 - 3", and with none withdrawn the
        ' line is just "Students: 25".
        Dim w = 0
        For Each item In Students
            If item.Withdrawn Then
                w += 1
            End If
        Next
        If w > 0 Then
            s += " - " & Format(w)
        End If

        s += vbCrLf & "Subject: " & Subject
        s += vbCrLf & "Title: " & Title

        s += vbCrLf & "UnnamedCompensatedQuestionnaires: " & UnnamedCompensatedQuestionnaires.ToString()
        s += vbCrLf & "UnnamedCompensation: " & UnnamedCompensation.ToString()
        s += vbCrLf & "UseAutomaticGrid: " & UseAutomaticGrid.ToString()
        s += vbCrLf & "UseNames: " & UseNames.ToString()
        s += vbCrLf & "Year: " & Year
        s += vbCrLf
        Return s
    End Function
    ''' <summary>
    ''' These initializers give each new instance its defaults, such as a scale from 1 to 10 with
    ''' pass 6, empty 3 and step 0.1.
    ''' </summary>
    Public Property AddFrontMatter As Boolean = True
    Public Property AssessLevel As Boolean = False
    Public Property CategoryLengths As New List(Of Integer)
    Public Property CategoryList As New ObservableCollection(Of QuestionsInCategory)
    Public Property Contents As New ObservableCollection(Of QuestionnaireContents)
    Public Property IgnoreLevels As Boolean = False
    Public Property KeepCategoriesSeparate As Boolean = False
    Public Property MarkEmpty As Double = 3
    Public Property MarkMax As Double = 10
    Public Property MarkMin As Double = 1
    Public Property MarkPass As Double = 6
    Public Property MarksDistributionColumnsSpan As Double = 1.0
    Public Property MarksStep As Double = 0.1
    ''' <summary>
    ''' Both answer counts start negative, MaxNumberOfAnswers at -1 and NumberOfAnswers at
    ''' Integer.MinValue, and ToString prints them unchanged.
    ''' </summary>
    Public Property MaxNumberOfAnswers As Integer = -1
    Public Property NumberOfQuestions As Integer = 0
    Public Property NumberOfQuestionnairesToBeCreated As Integer = 1
    Public Property NumberOfAnswers As Integer = Integer.MinValue
    Public Property QuestionnairesAssessed As Boolean = False
    Public Property QuestionnairesCreated As Boolean = False
    Public Property Questions As New List(Of QuestionData)
    Public Property SameQuestionsForEveryone As Boolean = False
    Public Property Students As New List(Of StudentData)
    Public Property Subject As String = ""
    Public Property Title As String = ""
    Public Property UnnamedCompensatedQuestionnaires As Integer = 0
    ''' <summary>
    ''' UnnamedCompensation defaults to 30 and UnnamedCompensatedQuestionnaires to 0.
    ''' </summary>
    Public Property UnnamedCompensation As Integer = 30
    Public Property UseAutomaticGrid As Boolean = True
    Public Property UseNames As Boolean = True
    Public Property Year As String = ""
End Class
