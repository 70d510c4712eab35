''' <summary>
''' Holds plain data for a test, its questionnaire entries and single answers, and renders each
''' object as text through ToString, one "name: value" line ending in vbCrLf per property.
''' TestDataJson owns a list of QuestionnaireContentsJson and places each entry's ToString text
''' inside its own, so one call renders the whole tree. Neither of those two classes refers to
''' QsInQuestionnaires. Every backing field starts as an empty string, zero, False or a new empty
''' list, so a newly constructed object renders without any Nothing values. No setter checks or
''' changes the value it is given.
''' </summary>
Public Class TestDataJson
    Public Sub New()

    End Sub
    Public Overrides Function ToString() As String
        Dim result As String
        ' assessLevel comes first, then every nested entry's block, then the remaining fields, so
        ' two entries give the assessLevel line, two multi-line entry blocks, and then the
        ' htmlIndex, id, numberOfQuestions and title lines.
        result = "assessLevel: " & assessLevel.ToString & vbCrLf
        ' Each entry's text already ends with vbCrLf, so the blocks are joined back to back with
        ' no separator, and an empty list adds nothing.
        For Each itm As QuestionnaireContentsJson In contents
            result += itm.ToString
        Next
        ' Joining with & treats a Nothing string as empty, so a string property set to Nothing
        ' prints as a bare label such as "id: ".
        result += "htmlIndex: " & htmlIndex & vbCrLf _
            & "id: " & id & vbCrLf _
            & "numberOfQuestions: " & numberOfQuestions.ToString & vbCrLf _
            & "title: " & title & vbCrLf
        Return result
    End Function

    Private _assessLevel As Boolean = False
    Public Property assessLevel As Boolean
        Get
            Return _assessLevel
        End Get
        Set(value As Boolean)
            _assessLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live list, so callers can Add entries to it directly and ToString
    ''' sees them; the setter swaps in a whole new list, and ToString enumerates it, so it expects a
    ''' list rather than Nothing.
    ''' </summary>
    Private _contents As New List(Of QuestionnaireContentsJson)
    Public Property contents As List(Of QuestionnaireContentsJson)
        Get
            Return _contents
        End Get
        Set(value As List(Of QuestionnaireContentsJson))
            _contents = value
        End Set
    End Property

    Private _htmlIndex As String = ""
    Public Property htmlIndex As String
        Get
            Return _htmlIndex
        End Get
        Set(value As String)
            _htmlIndex = value
        End Set
    End Property

    Private _id As String = ""
    Public Property id As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property

    ''' <summary>
    ''' Set on its own, and nothing here keeps it equal to contents.Count.
    ''' </summary>
    Private _numberOfQuestions As Integer = 0
    Public Property numberOfQuestions As Integer
        Get
            Return _numberOfQuestions
        End Get
        Set(value As Integer)
            _numberOfQuestions = value
        End Set
    End Property

    Private _title As String = ""
    Public Property title As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property
End Class

''' <summary>
''' One questionnaire entry holding answer strings, answer counts, point totals and a student's
''' names, printed by TestDataJson.ToString as one block.
''' </summary>
Public Class QuestionnaireContentsJson
    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Dim result As String
        ' Labels follow the alphabetical order of the property names, and the two integer lists
        ' are printed inline on their own labelled lines.
        result = "actualCompensation: " & actualCompensation.ToString & vbCrLf _
            & "givenAnswers: " & givenAnswers & vbCrLf _
            & "imageUri: " & imageUri & vbCrLf _
            & "levels:"
        ' Each value gets a leading space, and Format with an empty format string gives its
        ' general form, so levels {1, 3} prints as "levels: 1 3" and an empty list leaves just
        ' "levels:"; the next statement adds the vbCrLf that ends the line.
        For Each itm As Integer In levels
            result += " " & Format(itm, "")
        Next

        result += vbCrLf _
            & "numberOfAnswersEmpty: " & numberOfAnswersEmpty.ToString & vbCrLf _
            & "numberOfAnswersNO: " & numberOfAnswersNO.ToString & vbCrLf _
            & "numberOfAnswersOK: " & numberOfAnswersOK.ToString & vbCrLf _
            & "points: " & points.ToString & vbCrLf _
            & "pointsEmpty: " & pointsEmpty.ToString & vbCrLf _
            & "pointsMax: " & pointsMax.ToString & vbCrLf _
            & "possibleAnswers:"
        ' Follows the same pattern as levels, so possibleAnswers {2, 4, 5} prints as
        ' "possibleAnswers: 2 4 5" before the vbCrLf that comes next.
        For Each itm As Integer In possibleAnswers
            result += " " & Format(itm, "")
        Next

        result += vbCrLf _
            & "qID: " & qID.ToString & vbCrLf _
            & "rightAnswers: " & rightAnswers & vbCrLf _
            & "status: " & status.ToString & vbCrLf _
            & "studentFamilyName: " & studentFamilyName & vbCrLf _
            & "studentGivenName: " & studentGivenName & vbCrLf

        Return result
    End Function

    Private _actualCompensation As Integer = 0
    Public Property actualCompensation As Integer
        Get
            Return _actualCompensation
        End Get
        Set(value As Integer)
            _actualCompensation = value
        End Set
    End Property

    Private _givenAnswers As String = ""
    Public Property givenAnswers As String
        Get
            Return _givenAnswers
        End Get
        Set(value As String)
            _givenAnswers = value
        End Set
    End Property

    Private _imageUri As String = ""
    Public Property imageUri As String
        Get
            Return _imageUri
        End Get
        Set(value As String)
            _imageUri = value
        End Set
    End Property

    ''' <summary>
    ''' Like contents, the getter gives out the live list, and ToString enumerates it, so it expects
    ''' a list rather than Nothing.
    ''' </summary>
    Private _levels As New List(Of Integer)
    Public Property levels As List(Of Integer)
        Get
            Return _levels
        End Get
        Set(value As List(Of Integer))
            _levels = value
        End Set
    End Property

    ''' <summary>
    ''' The three answer counts are stored as given, and nothing here ties them to each other or to
    ''' the answer strings.
    ''' </summary>
    Private _numberOfAnswersEmpty As Integer = 0
    Public Property numberOfAnswersEmpty As Integer
        Get
            Return _numberOfAnswersEmpty
        End Get
        Set(value As Integer)
            _numberOfAnswersEmpty = value
        End Set
    End Property

    Private _numberOfAnswersNO As Integer = 0
    Public Property numberOfAnswersNO As Integer
        Get
            Return _numberOfAnswersNO
        End Get
        Set(value As Integer)
            _numberOfAnswersNO = value
        End Set
    End Property


    Private _numberOfAnswersOK As Integer = 0
    Public Property numberOfAnswersOK As Integer
        Get
            Return _numberOfAnswersOK
        End Get
        Set(value As Integer)
            _numberOfAnswersOK = value
        End Set
    End Property


    ''' <summary>
    ''' points, pointsEmpty and pointsMax are independent values, and no check keeps points within
    ''' pointsMax.
    ''' </summary>
    Private _points As Integer = 0
    Public Property points As Integer
        Get
            Return _points
        End Get
        Set(value As Integer)
            _points = value
        End Set
    End Property


    Private _pointsEmpty As Integer = 0
    Public Property pointsEmpty As Integer
        Get
            Return _pointsEmpty
        End Get
        Set(value As Integer)
            _pointsEmpty = value
        End Set
    End Property

    Private _pointsMax As Integer = 0
    Public Property pointsMax As Integer
        Get
            Return _pointsMax
        End Get
        Set(value As Integer)
            _pointsMax = value
        End Set
    End Property

    ''' <summary>
    ''' Shares the live-list behaviour of levels.
    ''' </summary>
    Private _possibleAnswers As New List(Of Integer)
    Public Property possibleAnswers As List(Of Integer)
        Get
            Return _possibleAnswers
        End Get
        Set(value As List(Of Integer))
            _possibleAnswers = value
        End Set
    End Property

    Private _qID As Integer = 0
    Public Property qID As Integer
        Get
            Return _qID
        End Get
        Set(value As Integer)
            _qID = value
        End Set
    End Property

    Private _rightAnswers As String = ""
    Public Property rightAnswers As String
        Get
            Return _rightAnswers
        End Get
        Set(value As String)
            _rightAnswers = value
        End Set
    End Property

    Private _status As Integer = 0
    Public Property status As Integer
        Get
            Return _status
        End Get
        Set(value As Integer)
            _status = value
        End Set
    End Property

    Private _studentFamilyName As String = ""
    Public Property studentFamilyName As String
        Get
            Return _studentFamilyName
        End Get
        Set(value As String)
            _studentFamilyName = value
        End Set
    End Property

    Private _studentGivenName As String = ""
    Public Property studentGivenName As String
        Get
            Return _studentGivenName
        End Get
        Set(value As String)
            _studentGivenName = value
        End Set
    End Property
End Class

''' <summary>
''' A flat record that pairs a questionnaire ID and a question number with an answer, an assessment
''' and a student's names; its ToString returns all six labelled lines in one expression.
''' </summary>
Public Class QsInQuestionnaires
        Public Sub New()

        End Sub

    Public Overrides Function ToString() As String
        Return "Answer: " & Answer & vbCrLf _
            & "Assessment: " & Assessment & vbCrLf _
            & "FamilyName: " & FamilyName & vbCrLf _
            & "GivenName: " & GivenName & vbCrLf _
            & "QuestionNumber: " & QuestionNumber.ToString & vbCrLf _
            & "QuestionnaireID: " & QuestionnaireID & vbCrLf
    End Function

    Private _Answer As String = ""
    Public Property Answer As String
        Get
            Return _Answer
        End Get
        Set(value As String)
            _Answer = value
        End Set
    End Property

    Private _Assessment As String = ""
    Public Property Assessment As String
        Get
            Return _Assessment
        End Get
        Set(value As String)
            _Assessment = value
        End Set
    End Property

    Private _FamilyName As String = ""
    Public Property FamilyName As String
        Get
            Return _FamilyName
        End Get
        Set(value As String)
            _FamilyName = value
        End Set
    End Property

    Private _GivenName As String = ""
    Public Property GivenName As String
        Get
            Return _GivenName
        End Get
        Set(value As String)
            _GivenName = value
        End Set
    End Property

    ''' <summary>
    ''' The only non-string property, so ToString converts it explicitly, and it stays 0 until it is
    ''' assigned.
    ''' </summary>
    Private _QuestionNumber As Integer = 0
    Public Property QuestionNumber As Integer
        Get
            Return _QuestionNumber
        End Get
        Set(value As Integer)
            _QuestionNumber = value
        End Set
    End Property

    Private _QuestionnaireID As String = ""
    Public Property QuestionnaireID As String
        Get
            Return _QuestionnaireID
        End Get
        Set(value As String)
            _QuestionnaireID = value
        End Set
    End Property
End Class
