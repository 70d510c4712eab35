Imports System.Globalization
Imports System.Xml.Serialization

''' <summary>
''' The rules that the program rests on. Format and FormatMark follow the current culture, so these
''' tests run with the invariant one; the program's Test and the culture are put back after each.
''' </summary>
<Collection("Program")>
Public Class RulesTests
    Implements IDisposable
    Private ReadOnly Program As ProgramFixture
    Private ReadOnly SavedTest As TestData = Test
    Private ReadOnly SavedCulture As CultureInfo = CultureInfo.CurrentCulture

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
        L = en
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Test = SavedTest
        CultureInfo.CurrentCulture = SavedCulture
    End Sub

    <Fact>
    Public Sub FormatMarkShowsTheDecimalsOfTheMarksStep()
        Assert.Equal("7.50", FormatMark(7.5, 0.25))
        Assert.Equal("7.5", FormatMark(7.5, 0.25, "#"))
        Assert.Equal("6.7", FormatMark(6.66, 0.1, "0"))
        Assert.Equal("6", FormatMark(6, 0.5, "#"))
        Assert.Equal("8", FormatMark(7.6, 1, "0"))
        ' Any other format letter counts as "0".
        Assert.Equal("6.0", FormatMark(6, 0.5, "x"))
    End Sub

    <Fact>
    Public Sub GAPublicConverterShowsAnswersInGroupsOfFive()
        Test = New TestData With {.NumberOfQuestions = 7}
        Dim Three As New List(Of String)(Enumerable.Repeat("abc", 7))
        ' Blank, "\" and "_" are no answer, "0" a cancelled one, digits 1-9 the letters A-I;
        ' letters past the question's answers count as cancelled; other characters are dropped.
        Assert.Equal("AB×_C|_×", GAPublicConverter("ab0 3\z", Three))
        Assert.Equal("AB×_C|_Z", GAPublicConverter("ab0 3\z"))
        Assert.Equal("AB", GAPublicConverter("a?b"))
        ' No more answers than questions, no "|" at the end, and the shown form comes back as it is.
        Assert.Equal("ABCDE|FG", GAPublicConverter("ABCDEFGHIJ"))
        Assert.Equal("ABCDE|FG", GAPublicConverter("ABCDE|FG"))
        ' The "|" of the shown form is no question: F is the sixth answer, checked against the sixth
        ' question's six choices, and C against the seventh question's three.
        Dim SixThenThree As New List(Of String)(Enumerable.Repeat("abcdef", 6)) From {"abc"}
        Assert.Equal("ABCDE|FC", GAPublicConverter("ABCDE|FC", SixThenThree))
        Test.NumberOfQuestions = 5
        Assert.Equal("ABCDE", GAPublicConverter("ABCDE"))
    End Sub

    <Fact>
    Public Sub NewIDGivesAnUnusedIDOfQIDLength()
        Dim DB As New Dictionary(Of String, QuestionData)
        Rnd(-1) : Randomize(7)
        Dim First As String = NewID(DB)
        ' The same random sequence again, with the first ID taken: it must change.
        DB.Add(First, New QuestionData)
        Rnd(-1) : Randomize(7)
        Dim Second As String = NewID(DB)
        Randomize()
        Assert.NotEqual(First, Second)
        For Each ID In {First, Second}
            Assert.Equal(QIDLength, ID.Length)
            Assert.All(ID, Sub(C) Assert.Contains(C.ToString, QIDChars))
        Next
    End Sub

    <Fact>
    Public Sub ExtractFieldAndShortenString()
        ' PopulateTestList reads fields from the raw text of a saved TestData.xml.
        Dim XML As New StringWriter
        Dim Writer As New XmlSerializer(GetType(TestData))
        Writer.Serialize(XML, New TestData With {.Title = "Fractions", .QuestionnairesCreated = True})
        Dim Text As String = XML.ToString
        Assert.Equal("Fractions", ExtractField("Title", Text))
        Assert.Equal("true", ExtractField("QuestionnairesCreated", Text))
        Assert.Equal("", ExtractField("Subject", Text))
        Assert.Equal("", ExtractField("NoSuchField", Text))
        ' Menu headers hold at most MaxLen characters, the cut marked with "...".
        Assert.Equal("short", ShortenString("short", 5))
        Dim Cut As String = ShortenString("C:\Courses\2024\Mathematics\", 12)
        Assert.True(Cut.Length <= 12, Cut)
        Assert.StartsWith("C:\Cour", Cut)
        Assert.EndsWith("...", Cut)
        Assert.EndsWith("...", ShortenString("abcdef", 1))
    End Sub

    <Fact>
    Public Sub VersionsConvertBetweenTextAndNumber()
        Assert.Equal(3001004, VersionStringToInteger("3.1.4"))
        Assert.Equal(3000001, VersionStringToInteger("3.0.1demo"))
        Assert.Equal(3010025, VersionStringToInteger("3.10.25" & vbCrLf & "RALMEVAN v9.9.9"))
        Assert.Equal(3002001, VersionStringToInteger("3.2.1" & vbLf & "9.9.9"))
        ' With one dot the two digits after it are minor and build: "2.15" is 2.1.5.
        Assert.Equal(2001005, VersionStringToInteger("2.15"))
        Assert.Equal(-1, VersionStringToInteger("3"))
        Assert.Equal("3.10.25", VersionIntegerToString(3010025))
        Assert.Equal("", VersionIntegerToString(-1))
        Assert.Equal("", VersionIntegerToString(1000000000))
    End Sub

    <Fact>
    Public Sub GetLevelFormatHasADigitPerDigitOfTheHighestLevel()
        Assert.Equal("0", GetLevelFormat(New List(Of QuestionData)))
        Assert.Equal("0", GetLevelFormat(New List(Of QuestionData) From {New QuestionData With {.Level = 9}}))
        Assert.Equal("00", GetLevelFormat(New List(Of QuestionData) From {
            New QuestionData With {.Level = 1}, New QuestionData With {.Level = 12}, New QuestionData With {.Level = 3}}))
    End Sub

    <Fact>
    Public Sub ActualNamesFollowCopiesAndFallBackToTheID()
        Dim T As New TestData
        T.Contents.Add(New QuestionnaireContents With {.ID = 1, .Student = New StudentData(0, "Rossi", "Anna", 0, False, False)})
        T.Contents.Add(New QuestionnaireContents With {.ID = 2})
        T.Contents.Add(New QuestionnaireContents With {.ID = 3, .UseAsID = 1})
        T.Contents.Add(New QuestionnaireContents With {.ID = 4, .UseAsID = 9})
        Assert.Equal("Rossi", ActualFamilyName(1, T, "→"))
        Assert.Equal("Anna", ActualGivenName(1, T, "N/A"))
        Assert.Equal("ID:2", ActualFamilyName(2, T, "→"))
        Assert.Equal("N/A", ActualGivenName(2, T, "N/A"))
        ' A copied questionnaire (UseAsID) shows its recipient's name after the arrow.
        Assert.Equal("→Rossi", ActualFamilyName(3, T, "→"))
        Assert.Equal("Anna", ActualGivenName(3, T, "N/A"))
        Assert.Equal("→ID:4", ActualFamilyName(4, T, "→"))
        Assert.Equal("N/A", ActualGivenName(4, T, "N/A"))
        T.UseNames = False
        Assert.Equal("ID:1", ActualFamilyName(1, T, "→"))
        Assert.Equal("N/A", ActualGivenName(1, T, "N/A"))
    End Sub

    <Fact>
    Public Sub CreateMementoListsCompensationsUpToALimit()
        Test = New TestData With {.NumberOfQuestions = 20, .NumberOfQuestionnairesToBeCreated = 10,
                                  .UnnamedCompensatedQuestionnaires = 2, .UnnamedCompensation = 30}
        Dim Named As New QuestionnaireContents With {.ID = 1, .ActualCompensation = 6, .PointsMax = 60,
                                                     .Student = New StudentData(30, "Rossi", "Anna", 0, False, False)}
        Dim Unnamed As New QuestionnaireContents With {.ID = 9, .ActualCompensation = 6, .PointsMax = 60}
        Dim M As String = ""
        CreateMemento(M, Named)
        CreateMemento(M, Unnamed)
        ' Neither a student without compensation nor an unnamed questionnaire outside the last two.
        CreateMemento(M, New QuestionnaireContents With {.ID = 2, .Student = New StudentData(0, "Verdi", "Marco", 0, False, False)})
        CreateMemento(M, New QuestionnaireContents With {.ID = 8, .ActualCompensation = 6, .PointsMax = 60})
        Assert.Equal("Allow ""Rossi, Anna"" 30% of extra time, or alternatively remove about 2.0 questions (6 points) from the questionnaire." &
                     vbCrLf & vbCrLf &
                     "Allow the recipient of questionnaire 009 30% of extra time, or alternatively remove about 2.0 questions (6 points) from the questionnaire.", M)
        ' Past 10 paragraph breaks (7 for unnamed ones) a single "[...]" closes the list.
        M = String.Join(vbCrLf & vbCrLf, Enumerable.Repeat("x", 11))
        CreateMemento(M, Named)
        CreateMemento(M, Named)
        Assert.Equal(String.Join(vbCrLf & vbCrLf, Enumerable.Repeat("x", 11)) & vbCrLf & vbCrLf & "[...]", M)
        M = String.Join(vbCrLf & vbCrLf, Enumerable.Repeat("x", 8))
        CreateMemento(M, Unnamed)
        Assert.EndsWith("x" & vbCrLf & vbCrLf & "[...]", M)
    End Sub

    <Fact>
    Public Sub StudentsSortByNameThenCompensationFontAndWithdrawal()
        Dim Anna As New StudentData(0, "Rossi", "Anna", 0, False, False)
        Dim AnnaMore As New StudentData(10, " rossi ", "ANNA", 0, False, False)
        Dim Luca As New StudentData(0, "Bianchi", "Luca", 0, False, False)
        Dim AnnaFont As New StudentData(0, "Rossi", "Anna", 0, True, False)
        Dim AnnaGone As New StudentData(0, "Rossi", "Anna", 0, False, True)
        ' As WinStudents sorts its list.
        Dim Students As New List(Of StudentData) From {Anna, AnnaMore, Luca, AnnaFont, AnnaGone}
        Students.Sort()
        Assert.Equal({Luca, Anna, AnnaGone, AnnaFont, AnnaMore}, Students)
        ' Status is no part of the order.
        Assert.Equal(0, Anna.CompareTo(New StudentData(0, "Rossi", "Anna", 3, False, False)))
    End Sub
End Class
