Imports System.Xml.Serialization

<Collection("Program")>
Public Class TestDataTests
    Implements IDisposable
    Private ReadOnly Program As ProgramFixture
    ''' <summary>
    ''' A new instance is made for each test, so each test gets this folder freshly created, and
    ''' Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly Folder As String

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
        ' L = en makes the result messages English, as the assertions expect.
        L = en
        ' A test folder as the program names it: course & "ESCVtest " & label & "\".
        Folder = Program.Home & "ESCVtest 1.02\"
        Directory.CreateDirectory(Folder)
    End Sub

    <Fact>
    Public Sub LoadsTestDataAsTheProgramSavesIt()
        ' Compensations are already whole percentages here, so loading must keep them as they are.
        Dim Saved As New TestData With {.Title = "Fractions", .UnnamedCompensation = 30}
        Saved.Students.Add(New StudentData(5, "Rossi", "Anna", 0, False, False))
        Saved.Contents.Add(New QuestionnaireContents With {.ID = 1, .Student = New StudentData(5, "Rossi", "Anna", 0, False, False)})
        ' As SaveTestData (MainWindow.10.xaml.vb) writes it.
        Using SW As New StreamWriter(Folder & "TestData.xml")
            Dim Writer As New XmlSerializer(GetType(TestData))
            Writer.Serialize(SW, Saved)
        End Using
        ' Result is passed in as "OK" and comes back changed only when loading reports something;
        ' a current-format file leaves it at "OK".
        Dim Result As String = "OK"
        Dim T As TestData = LoadAndConvertTestData(Folder & "TestData.xml", Result)
        Assert.Equal("OK", Result)
        Assert.Equal("Fractions", T.Title)
        Assert.Equal(30, T.UnnamedCompensation)
        ' Both the student list and the student inside a questionnaire keep 5, showing that no
        ' conversion ran.
        Assert.Equal(5, T.Students(0).Compensation)
        Assert.Equal("Rossi", T.Contents(0).Student.FamilyName)
        Assert.Equal(5, T.Contents(0).Student.Compensation)
    End Sub

    <Fact>
    Public Sub ConvertsOlderTestData()
        ' An older program's file (Windows line ends): no Status and UseAlternativeFont, and
        ' compensations as fractions ("0.3"), negative or as 1 for none.
        File.WriteAllText(Folder & "TestData.xml", String.Join(vbCrLf, {
            "<?xml version=""1.0"" encoding=""utf-8""?>",
            "<TestData xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">",
            "  <Contents>",
            "    <QuestionnaireContents>",
            "      <ID>1</ID>",
            "      <Student>",
            "        <Compensation>0.3</Compensation>",
            "        <FamilyName>Rossi</FamilyName>",
            "        <GivenName>Anna</GivenName>",
            "        <Withdrawn>false</Withdrawn>",
            "      </Student>",
            "    </QuestionnaireContents>",
            "    <QuestionnaireContents>",
            "      <ID>2</ID>",
            "      <Student>",
            "        <Compensation>1</Compensation>",
            "        <FamilyName>Bianchi</FamilyName>",
            "        <GivenName>Luca</GivenName>",
            "        <Withdrawn>false</Withdrawn>",
            "      </Student>",
            "    </QuestionnaireContents>",
            "  </Contents>",
            "  <Students>",
            "    <StudentData>",
            "      <Compensation>0.3</Compensation>",
            "      <FamilyName>Rossi</FamilyName>",
            "      <GivenName>Anna</GivenName>",
            "      <Withdrawn>false</Withdrawn>",
            "    </StudentData>",
            "    <StudentData>",
            "      <Compensation>-0.2</Compensation>",
            "      <FamilyName>Neri</FamilyName>",
            "      <GivenName>Carla</GivenName>",
            "      <Withdrawn>true</Withdrawn>",
            "    </StudentData>",
            "    <StudentData>",
            "      <Compensation>1</Compensation>",
            "      <FamilyName>Bianchi</FamilyName>",
            "      <GivenName>Luca</GivenName>",
            "      <Withdrawn>false</Withdrawn>",
            "    </StudentData>",
            "    <StudentData>",
            "      <Compensation>0</Compensation>",
            "      <FamilyName>Verdi</FamilyName>",
            "      <GivenName>Marco</GivenName>",
            "      <Withdrawn>false</Withdrawn>",
            "    </StudentData>",
            "  </Students>",
            "  <UnnamedCompensation>0.2</UnnamedCompensation>",
            "</TestData>"}))
        Dim Result As String = "OK"
        Dim T As TestData = LoadAndConvertTestData(Folder & "TestData.xml", Result)
        ' The label "1.02" in the message comes from the folder name "ESCVtest 1.02".
        Assert.Equal("Load test data: Test 1.02 converted to new format: check compensations in students' list.", Result)
        ' Traced from the file: 0.3 becomes 30, -0.2 becomes 20, 1 (no compensation) becomes 0,
        ' and 0 stays 0.
        Assert.Equal({30, 20, 0, 0}, T.Students.Select(Function(S) S.Compensation))
        ' The alternative font goes to every student who had any compensation, 1 included.
        Assert.Equal({True, True, True, False}, T.Students.Select(Function(S) S.UseAlternativeFont))
        ' Withdrawn is read from the file unchanged by the conversion.
        Assert.True(T.Students(1).Withdrawn)
        ' Students inside questionnaires convert the same way: 0.3 becomes 30 and 1 becomes 0.
        Assert.Equal({30, 0}, T.Contents.Select(Function(Q) Q.Student.Compensation))
        Assert.Equal({True, True}, T.Contents.Select(Function(Q) Q.Student.UseAlternativeFont))
        ' The unnamed compensation follows the same rule: 0.2 becomes 20.
        Assert.Equal(20, T.UnnamedCompensation)
    End Sub

    <Fact>
    Public Sub MissingOrBrokenFileGivesTheReason()
        Dim Result As String = "OK"
        ' A missing file gives Nothing instead of an exception, and the reason follows the "Load
        ' test data: " prefix.
        Assert.Null(LoadAndConvertTestData(Folder & "NoSuchFile.xml", Result))
        Assert.StartsWith("Load test data: ", Result)
        Assert.True(Result.Length > "Load test data: ".Length)
        ' The XML is cut off mid-element, so deserializing it fails.
        File.WriteAllText(Folder & "TestData.xml", "<TestData><Title>cut sho")
        ' Result is reset so that this check does not rest on the message left by the missing-file
        ' case.
        Result = "OK"
        Assert.Null(LoadAndConvertTestData(Folder & "TestData.xml", Result))
        Assert.StartsWith("Load test data: ", Result)
        Assert.True(Result.Length > "Load test data: ".Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting recursively also removes the TestData.xml written by the test.
        Directory.Delete(Folder, True)
    End Sub
End Class
