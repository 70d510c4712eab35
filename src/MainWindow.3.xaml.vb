' Builds the course averages table and its HTML export, question category lists and trees, and a
' LaTeX table of per-category answer results. CreateAveragesColumnsList picks test keys (such as
' 3.07) and term keys (such as 3.) that are found in T_AvData. CreateAverages fills the shared
' Averages list with one row per student who has not withdrawn, and can add three statistics rows.
' CreateAveragesTable then turns Averages and the dgvAverages column headers, through
' CreateHeaderWithPopup, into HTML, so it reflects whatever CreateAverages last produced.
Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "T_AvData"
#End Region ' T_AvData

#Region "CreateAverages"
    ''' <summary>
    ''' Columns holds test keys (4 characters) and term keys (2 characters). Each student row's
    ''' Marks gets the total at index 0 followed by one entry per such column, so Marks(j) lines up
    ''' with Columns(j - 1).
    ''' </summary>
    Private Sub CreateAverages(ResetTestList As Boolean,
                               ByRef Columns As List(Of String))

        Dim E As AveragesTableRow
        Dim i, j As Integer
        Dim WeightSum As Double
        Dim ER As String = Space(5)
        Dim TestID As String
        Dim NewAverages() As Double
        Dim Students As List(Of StudentData)
        Dim Values As List(Of Double)
        Dim Total As Double

        ' The student list is read from a CSV file inside the course folder, named after that
        ' folder.
        Students = LoadStudents(Options.PathCourse &
                                   DirectoryName(Options.PathCourse) & ".csv")

        ' The combo box is filled from the last column back to the first, so it lists the columns
        ' in reverse order. Term columns get the localised "Term" label, and any other column gets
        ' its T_AvData AvString.
        If ResetTestList Then
            txtSetWeight.Text = ""
            cboViewTestWeight.Items.Clear()
            i = Columns.Count - 1
            Do While i >= 0
                Select Case Len(Columns.Item(i))
                    Case 2
                        cboViewTestWeight.Items.Add(D("Term:", -1).Replace(":", " ") & Columns.Item(i))
                    Case Else
                        cboViewTestWeight.Items.Add(Columns.Item(i) & " " &
                                                    T_AvData(Columns.Item(i)).AvString)
                End Select
                i -= 1
            Loop
        End If ' ResetTestList

        ' START Create New Averages list
        ' New Averages list
        ' ==================
        Averages.Clear()

        For i = 0 To Students.Count - 1
            If Students.Item(i).Withdrawn = False Then
                E = New AveragesTableRow With {
                    .FamilyName = Students.Item(i).FamilyName,
                    .GivenName = Students.Item(i).GivenName
                }
                ' Index 0 is filled in only after all columns are read, because the weighted total
                ' needs every mark first.
                E.Marks.Add("")     ' Placeholder for the 'total average'
                ' Add results to student's List ...
                For j = 0 To Columns.Count - 1
                    ' A term column gets EvaluateTermAverage for this student. A test column is
                    ' looked up under a key made of the column, a dot and "FamilyName|GivenName",
                    ' and a missing entry gives an empty mark. Columns of any other length add
                    ' nothing, and later marks would then shift against Columns.
                    Select Case Len(Columns.Item(j))
                        Case 2
                            E.Marks.Add(EvaluateTermAverage(Columns.Item(j),
                                                            "." & Students.Item(i).FamilyName & "|" &
                                                            Students.Item(i).GivenName))
                        Case 4
                            TestID = Columns.Item(j) & "." & Students.Item(i).FamilyName & "|" &
                                     Students.Item(i).GivenName
                            If T_AvData.ContainsKey(TestID) Then
                                E.Marks.Add(T_AvData.Item(TestID).AvString)
                            Else
                                E.Marks.Add("")
                            End If
                    End Select

                Next j
                ' The key is the student's position in the loaded list plus one, so it stays tied
                ' to that list even when withdrawn students leave gaps.
                Averages.Add(New KeyValuePair(Of Integer, AveragesTableRow)(i + 1, E))
            End If
        Next i

        mnuShowAveragesCSV.IsEnabled = Averages.Count > 0

        ' --- Evaluate average of every student ---
        For Each S As KeyValuePair(Of Integer, AveragesTableRow) In Averages
            Total = 0 : WeightSum = 0

            ' Only marks whose column has its own weight entry in T_AvData count. Val reads only a
            ' dot as the decimal separator, so commas are replaced first. Negative marks are left
            ' out of both sums.
            For j = 1 To S.Value.Marks.Count - 1
                If Not String.IsNullOrEmpty(S.Value.Marks(j)) AndAlso
                    Val(S.Value.Marks(j).Replace(",", ".")) >= 0 AndAlso
                    T_AvData.ContainsKey(Columns(j - 1)) Then

                    ' WeightSum collects the weights, so the total is a weighted mean. With weights
                    ' 2 and 1 and marks 3 and 6 it is (2*3 + 1*6) / 3 = 4.
                    WeightSum += T_AvData(Columns(j - 1)).AvDouble
                    Total += T_AvData(Columns(j - 1)).AvDouble *
                             Val(S.Value.Marks(j).Replace(",", "."))
                End If
            Next j

            ' With no weighted mark, the total stays empty and Assessment is 0. Otherwise
            ' Assessment is -1 below Test.MarkPass and 1 at or above it. Rows are changed in place
            ' because each pair holds the row object itself.
            If WeightSum <> 0 Then
                S.Value.Marks(0) = Format(Total / WeightSum, Options.AveragesFormat)

                If Total / WeightSum < Test.MarkPass Then
                    S.Value.Assessment = -1
                Else
                    S.Value.Assessment = 1
                End If
            Else
                S.Value.Marks(0) = ""
                S.Value.Assessment = 0
            End If
        Next S

        ' The three statistics rows get keys 1000 to 1002 and start with empty Marks. The loop
        ' below gives them one entry per student Marks index, so they end up as long as the
        ' student rows.
        If Options.ShowAveragesIndexes Then
            ' --- Calculate Arithmetic mean and Standard deviation ---
            Averages.Add(New KeyValuePair(Of Integer, AveragesTableRow)(1000,
                             New AveragesTableRow With {
                                 .GivenName = ER & D("Arithmetic mean", -1)}))

            Averages.Add(New KeyValuePair(Of Integer, AveragesTableRow)(1001,
                             New AveragesTableRow With {
                                 .GivenName = ER & D("Standard deviation", -1)}))

            Averages.Add(New KeyValuePair(Of Integer, AveragesTableRow)(1002,
                             New AveragesTableRow With {
                                 .GivenName = ER & D("Median", -1)}))

            ' The loop runs to Columns.Count inclusive because Marks has one more entry than
            ' Columns, the total at index 0.
            For i = 0 To Columns.Count
                Values = New List(Of Double)

                For Each S As KeyValuePair(Of Integer, AveragesTableRow) In Averages
                    ' Keys above 999 mark the three statistics rows, so only student rows feed the
                    ' statistics. Student keys are Students positions plus one, which leaves
                    ' gaps where students have withdrawn.
                    If S.Key <= 999 AndAlso
                            Not String.IsNullOrEmpty(S.Value.Marks(i)) Then

                        ' The key test comes first with AndAlso, so the statistics rows, whose
                        ' Marks are still shorter, are never indexed here.
                        Values.Add(Val(S.Value.Marks(i).Replace(",", ".")))
                    End If
                Next S

                ' GetStatistics returns Nothing or an array read as mean, standard deviation and
                ' median. These go into the rows labelled in that order.
                NewAverages = GetStatistics(Values)

                ' The statistics rows were added last, so Count - 3, Count - 2 and Count - 1
                ' always address them. An empty result still adds a blank to each row, so the
                ' columns stay aligned.
                If IsNothing(NewAverages) Then
                    Averages(Averages.Count - 3).Value.Marks.Add("")
                    Averages(Averages.Count - 2).Value.Marks.Add("")
                    Averages(Averages.Count - 1).Value.Marks.Add("")
                Else
                    Averages(Averages.Count - 3).Value.Marks.
                        Add(ER & Format(NewAverages(0), Options.AveragesFormat))
                    Averages(Averages.Count - 2).Value.Marks.
                        Add(ER & Format(NewAverages(1), Options.AveragesFormat))
                    Averages(Averages.Count - 1).Value.Marks.
                        Add(ER & Format(NewAverages(2), Options.AveragesFormat))
                End If
            Next i
        End If
    End Sub
#End Region ' CreateAverages

#Region "CreateAveragesColumnsList"
    ''' <summary>
    ''' Create list of columns for averages.
    ''' </summary>
    Private Function CreateAveragesColumnsList() As List(Of String)
        Dim Line As New List(Of String)
        Dim cp As String = ""
        Dim T, S As Integer

        ' Terms 1 to 9 and sections 01 to 99 are probed. A term key is added after its own tests,
        ' so a term sits just after its tests in the list. cp ends as the highest term that has
        ' data.
        For T = 1 To 9
            ' --- Tests or sections of tests in terms ---
            For S = 1 To 99
                Dim tp As String = Format(T, "") & "." & Format(S, "00")
                If TestOrTermInAvData(tp) Then
                    Line.Add(tp)
                End If
            Next S

            If Options.TermsAverages Then
                Dim tp As String = Format(T, "") & "."
                If TestOrTermInAvData(tp) Then
                    Line.Add(tp)
                    cp = Format(T, "") & "."
                End If
            End If
        Next T
        ' --- Delete items, that should not be shown on the averages pages ---
        If Options.TermsAverages Then
            If Options.TermsAveragesOnly Then
                If Options.TermsAveragesIncludeLast Then
                    ' Delete Tests
                    For T = Line.Count - 1 To 0 Step -1
                        ' With TermsAveragesOnly and TermsAveragesIncludeLast, every 4-character
                        ' test key is removed and only term keys remain.
                        If Len(Line.Item(T)) = 4 Then
                            Line.RemoveAt(T)
                        End If
                    Next T
                Else
                    ' --- Last term results are always shown in columns other than Term ---
                    If Line.Count > 0 AndAlso Len(Line.Item(Line.Count - 1)) = 2 Then
                        ' Without TermsAveragesIncludeLast, the trailing term key is dropped, but
                        ' the tests of term cp are kept. Example: for 1.01, 1.02, 1., 2.01, 2.
                        ' with cp = "2.", dropping 2. and then tests outside term 2 leaves 1. and
                        ' 2.01.
                        Line.RemoveAt(Line.Count - 1)
                    End If
                    ' Delete Tests, unless those in current term
                    For T = Line.Count - 1 To 0 Step -1
                        If Len(Line.Item(T)) = 4 And Not Line.Item(T).StartsWith(cp) Then
                            Line.RemoveAt(T)
                        End If
                    Next T
                End If ' Not Options.TermsAveragesIncludeLast
            Else
                ' When tests are shown too, only the trailing term key is dropped, unless the last
                ' term is to be included.
                If Line.Count > 0 AndAlso
                    Not Options.TermsAveragesIncludeLast AndAlso Len(Line.Item(Line.Count - 1)) = 2 Then
                    Line.RemoveAt(Line.Count - 1)
                End If
            End If ' Not Options.TermsAveragesOnly
        End If ' Options.TermsAverages

        Return Line
    End Function
#End Region ' CreateAveragesColumnsList

#Region "CreateAveragesTable"
#Region "Create data table"
    ''' <summary>
    ''' Create HTML table of the averages.
    ''' </summary>
    Private Function CreateAveragesTable(Switcher As Boolean,
                                         Indentation As Integer) As String

        Dim j As Integer
        ' Switcher chooses the table id "tableWithTerms" or "tableWithoutTerms", and it is passed
        ' on so the header popups get matching ids.
        Dim R As String = Space(Indentation) & "<table id=""tableWith"

        If Not Switcher Then
            R &= "out"
        End If
        R &= "Terms"">" & vbNewLine & Space(Indentation + 2) & "<tr>" & vbNewLine

        ' --- Table header ---
        For Each col As DataGridColumn In dgvAverages.Columns
            ' Headers come from the grid's columns, not from the column key list, so the grid must
            ' already show the columns that Averages was built with.
            R &= CreateHeaderWithPopup(col.Header.ToString,
                                       Indentation + 4, Switcher)
        Next col

        R &= Space(Indentation + 2) & "</tr>" & vbNewLine

        ' --- Table body ---
        For Each V As KeyValuePair(Of Integer, AveragesTableRow) In Averages
            ' Rows without a total, and the statistics rows (keys above 999), get the "empty"
            ' class. Other rows are classed by comparing the total with Test.MarkPass after a
            ' comma becomes a dot.
            If String.IsNullOrEmpty(V.Value.Marks(0)) Or V.Key <= 0 Or V.Key > 999 Then
                R &= Space(Indentation + 2) & "<tr class=""empty"">" & vbNewLine
            ElseIf Val(V.Value.Marks(0).Replace(",", ".")) < Test.MarkPass Then
                R &= Space(Indentation + 2) & "<tr class=""no"">" & vbNewLine
            Else
                R &= Space(Indentation + 2) & "<tr class=""ok"">" & vbNewLine
            End If

            R &= Space(Indentation + 4) & "<td class=""c"">"
            ' Only student rows show their key in the first cell. Statistics rows leave it blank
            ' and carry their label in the given-name cell.
            If V.Key > 0 And V.Key <= 999 Then
                R &= "&nbsp;" & Format(V.Key, "") & "&nbsp;"
            End If

            R &= "</td>" & vbNewLine &
                 Space(Indentation + 4) & "<td class=""b"">" & V.Value.FamilyName & "</td>" & vbNewLine &
                 Space(Indentation + 4) & "<td>" & V.Value.GivenName & "</td>" & vbNewLine

            ' The total always goes in a "bc" cell. Each later mark is classed pass or fail only
            ' in student rows and only when it is not empty.
            If V.Value.Marks.Count > 0 Then
                R = R & Space(Indentation + 4) & "<td class=""bc"">"
                R &= V.Value.Marks(0) & "</td>" & vbNewLine

                For j = 1 To V.Value.Marks.Count - 1
                    If V.Key > 0 And V.Key <= 999 AndAlso Not String.IsNullOrEmpty(V.Value.Marks(j)) Then
                        If Val(V.Value.Marks(j).Replace(",", ".")) < Test.MarkPass Then
                            R &= Space(Indentation + 4) & "<td class=""cno"">"
                        Else
                            R &= Space(Indentation + 4) & "<td class=""cok"">"
                        End If
                    Else
                        R &= Space(Indentation + 4) & "<td class=""c"">"
                    End If
                    R &= V.Value.Marks(j) & "</td>" & vbNewLine
                Next j
            End If

            R &= Space(Indentation + 2) & "</tr>" & vbNewLine
        Next V

        Return R & Space(Indentation) & "</table>"
    End Function
#End Region ' Create data table
#End Region ' CreateAveragesTable

#Region "CreateCategoryListDB"
    ''' <summary>
    ''' Create list of Categories of a Question from the Question database
    ''' </summary>
    ''' <param name="CTitem_WillBeEmptied">Reference to parental TreeViewItem. Value will be changed.</param>
    Private Function CreateCategoryListDB(ByRef CTitem_WillBeEmptied As TreeViewItem) As List(Of String)
        Dim Temp As New List(Of String)

        ' The loop climbs parent by parent until Parent is Nothing, which leaves the caller's
        ' variable as Nothing because it is passed ByRef. Reversing then puts the root first.
        ' Example: Questions > Maths > Algebra gives Maths, Algebra once the root is removed.
        While Not IsNothing(CTitem_WillBeEmptied)
            Temp.Add(CTitem_WillBeEmptied.Header)
            CTitem_WillBeEmptied = CTitem_WillBeEmptied.Parent
        End While
        Temp.Reverse()

        If Temp.Count > 0 Then
            ' Delete root category (eg. "Questions")
            Temp.RemoveAt(0)
        End If

        Return Temp
    End Function
#End Region ' CreateCategoryListDB

#Region "CreateCategoryListTest"
    ''' <summary>
    ''' Create Category list of questions in Test database
    ''' </summary>
    Private Function CreateCategoryListTest() As ObservableCollection(Of QuestionsInCategory)
        Dim LevelFormat, CategoryString As String
        Dim ResultIndex, CategoryListIndex As Integer
        Dim Result As New ObservableCollection(Of QuestionsInCategory)
        Dim Temp As ObservableCollection(Of QuestionsInCategory)

        ' -----------------------
        ' Collect category levels
        LevelFormat = GetLevelFormat(Test.Questions)
        Temp = New ObservableCollection(Of QuestionsInCategory)
        ' -----------------------------
        ' Collect column and row totals
        For Each X As QuestionData In Test.Questions
            ' Each question counts under its serialised category, with " / " and its level
            ' formatted by GetLevelFormat added unless Test.IgnoreLevels. This matches the keys
            ' used in Test.CategoryList.
            CategoryString = CategoryListSerialise(X.Category)
            If Not Test.IgnoreLevels Then
                CategoryString &= " / " & Format(X.Level, LevelFormat)
            End If

            ResultIndex = CategoryListIndexOf(CategoryString, Result)
            CategoryListIndex = CategoryListIndexOf(CategoryString, Test.CategoryList)

            ' Total counts the questions in each category. Used is copied from Test.CategoryList
            ' for that category, and a category missing there gets 0.
            If ResultIndex >= 0 Then
                Result(ResultIndex).Total += 1
                If CategoryListIndex >= 0 Then
                    Result(ResultIndex).Used = Test.CategoryList(CategoryListIndex).Used
                Else
                    Result(ResultIndex).Used = 0
                End If
            Else
                If CategoryListIndex >= 0 Then
                    Result.Add(New QuestionsInCategory(CategoryString, 1, Test.CategoryList(CategoryListIndex).Used))
                Else
                    Result.Add(New QuestionsInCategory(CategoryString, 1, 0))
                End If
            End If
        Next X

        ' The output is sorted by CategoryWithLevel. Used is capped at Total, so a category never
        ' asks for more questions than it holds. Example: Used 5 and Total 3 give 3.
        For Each ListItem As QuestionsInCategory In (From oqic As QuestionsInCategory In Result
                                                     Select oqic Order By oqic.CategoryWithLevel Ascending)
            ListItem.Used = Math.Min(ListItem.Used, ListItem.Total)
            Temp.Add(ListItem)
        Next ListItem

        Return Temp
    End Function
#End Region ' CreateCategoryListTest

#Region "CreateCategoryStatistics"
    ''' <summary>
    ''' Counts the answers to each category's questions as right, empty or wrong across all of
    ''' Test.Contents, optionally per level. It then writes a LaTeX table with one row per category,
    ''' listing the rounded percentage of each kind and the number of answers. The SortedDictionary
    ''' keeps the rows in category-key order.
    ''' </summary>
    Public Function CreateCategoryStatistics(DifferentiateLevels As Boolean,
                                             Indentation As Integer) As String
        Dim Answer As Char
        Dim Cat, LevelFormat As String
        Dim CatList As List(Of String)
        Dim S As TestStatistics
        Dim Q As Integer
        Dim Sum As Integer
        Dim List As New SortedDictionary(Of String, TestStatistics)
        Dim Result As String

        LevelFormat = GetLevelFormat(Test.Questions)

        For Each TC As QuestionnaireContents In Test.Contents
            For QD As Integer = 0 To Len(TC.GivenAnswers) - 1

                ' Position QD in GivenAnswers belongs to question TC.QuestionsID(QD), whose
                ' category (and optionally its level) gives the key. Mid counts from 1, hence QD +
                ' 1 below.
                Cat = CategoryListSerialise(
                          Test.Questions(IndexOfQInListOfQD(TC.QuestionsID(QD),
                                                            Test.Questions)).Category)

                If DifferentiateLevels Then
                    Cat &= " / " & Format(Test.Questions(IndexOfQInListOfQD(TC.QuestionsID(QD),
                                                                            Test.Questions)).Level,
                                          LevelFormat)
                End If ' DifferentiateLevels

                If Not List.ContainsKey(Cat) Then
                    List.Add(Cat, New TestStatistics)
                End If
                S = List.Item(Cat)

                ' "_" counts as an empty answer. Otherwise the character is compared with the one
                ' at the same position in RightAnswers.
                Answer = CChar(Mid(TC.GivenAnswers, QD + 1, 1))
                If Answer = "_" Then
                    S.Empty += 1
                ElseIf Answer = CChar(Mid(TC.RightAnswers, QD + 1, 1)) Then
                    S.OK += 1
                Else
                    S.No += 1
                End If

                ' The counts are written back under the same key, so they are kept even if
                ' TestStatistics is a value type and S is only a copy.
                List.Item(Cat) = S
            Next QD
        Next TC

        Result = Space(Indentation) & "\begin{center}" & vbNewLine
        ' \RALMEVANPercent is not a standard LaTeX command and must be defined by the document that
        ' includes this table.
        Result &= Space(Indentation + 2) & "\begin{tabular}{|l||c|c|c|r|}" & vbNewLine
        Result &= Space(Indentation + 4) & "\hline" & vbNewLine
        Result &= Space(Indentation + 4) & D("Category", -1) & "&"
        If Options.ReportUseColours Then
            Result &= "\textcolor{green}{"
        End If
        Result &= "\checkmark"
        If Options.ReportUseColours Then
            Result &= "}"
        End If
        Result &= "&$\emptyset$&"
        If Options.ReportUseColours Then
            Result &= "\textcolor{red}{"
        End If
        Result &= "$\pmb{\times}$"
        If Options.ReportUseColours Then
            Result &= "}"
        End If
        Result &= "&" & D("Questions", -1) & "\\" & vbNewLine
        Result &= Space(Indentation + 4) & "\hline" & vbNewLine
        Result &= Space(Indentation + 4) & "\hline" & vbNewLine

        For Each SC As KeyValuePair(Of String, TestStatistics) In List
            ' A key is only created just before an answer is counted, so Sum is at least 1 and the
            ' divisions below are safe.
            Sum = SC.Value.OK + SC.Value.Empty + SC.Value.No

            ' All pieces from FormatCategory except the last go on rows of their own with empty
            ' cells. Pieces after the first are indented by \hspace, and the last piece shares its
            ' row with the figures.
            CatList = FormatCategory(AddLvl(SC.Key), 58)
            For Q = 0 To CatList.Count - 2
                Result &= Space(Indentation + 4)
                If Q > 0 Then
                    Result &= "\hspace{0.5in}"
                End If
                Result &= CatList(Q) & "&&&&\\" & vbNewLine
            Next Q

            Result &= Space(Indentation + 4)
            If CatList.Count > 1 Then
                Result &= "\hspace{0.5in}"
            End If
            Result &= CatList(CatList.Count - 1) & "&"
            If Options.ReportUseColours Then
                Result &= "\textcolor{green}{"
            End If
            ' Each share is rounded on its own, so the three need not add to 100. Example: OK 1,
            ' Empty 1, No 1 give 33, 33 and 33 with a Sum of 3.
            Result &= Format(100 * SC.Value.OK / Sum, "0") & "\RALMEVANPercent"
            If Options.ReportUseColours Then
                Result &= "}"
            End If
            Result &= "&" & Format(100 * SC.Value.Empty / Sum, "0") & "\RALMEVANPercent&"
            If Options.ReportUseColours Then
                Result &= "\textcolor{red}{"
            End If
            Result &= Format(100 * SC.Value.No / Sum, "0") & "\RALMEVANPercent"
            If Options.ReportUseColours Then
                Result &= "}"
            End If
            Result &= "&" & Format(Sum, "") & "\\" & vbNewLine
            Result &= Space(Indentation + 4) & "\hline" & vbNewLine
        Next SC

        Return Result & Space(Indentation + 2) & "\end{tabular}" & vbNewLine &
               Space(Indentation) & "\end{center}"
    End Function
#End Region ' CreateCategoryStatistics

#Region "CreateCategoryTree"
    ''' <summary>
    ''' Builds a single root item named FirstElement and grows the category levels of every question
    ''' in DB beneath it through PopulateCategoryTree. Tags serve as counters that start from an
    ''' unset Tag.
    ''' </summary>
    Private Function CreateCategoryTree(ByRef DB As Dictionary(Of String, QuestionData),
                                        FirstElement As String) As List(Of TreeViewItem)

        Dim j As Integer
        Dim CTitem As TreeViewItem
        Dim Result As New List(Of TreeViewItem)

        ' --- Add first level tree item ---
        Result.Add(New TreeViewItem With {.Header = FirstElement})

        ' --- Add other items ---
        For Each Q As KeyValuePair(Of String, QuestionData) In DB
            CTitem = Result(0)
            ' The root's Tag gains one per question. After each level is passed to
            ' PopulateCategoryTree, the Tag of the item CTitem then refers to gains one.
            Result(0).Tag = 1 + CInt(Val(Result(0).Tag))
            For j = 0 To Q.Value.Category.Count - 1
                PopulateCategoryTree(CTitem, Q.Value.Category(j))
                CTitem.Tag = 1 + CInt(Val(CTitem.Tag))
            Next j
        Next Q

        Return Result
    End Function
#End Region ' CreateCategoryTree

#Region "CreateHeaderWithPopup"
    ''' <summary>
    ''' Returns one HTML header cell. Test and term headers get a clickable popup, and any other
    ''' header becomes a plain "noPopup" cell.
    ''' </summary>
    Private Function CreateHeaderWithPopup(Header As String,
                                           Indentation As Integer,
                                           Switcher As Boolean) As String
        Dim PopUpStr, Level As String
        Dim R As String

        ' --- Get level of question, term or test ---
        Level = Strings.Left(Header, 4)
        PopUpStr = Space(Indentation)

        ' The first form matches test headers, a digit, a dot, two characters and then " [". The
        ' second form matches term headers, a digit followed by ". [".
        If (Len(Header) > 6 AndAlso Mid(Header, 2, 1) = "." AndAlso Mid(Header, 5, 2) = " [") OrElse
            (Len(Header) > 4 AndAlso Mid(Header, 2, 3) = ". [") Then

            ' For a term, the key is cut to "2." and the title is the localised "Averages of term"
            ' text with ### replaced by the term digit. For a test, the title is that test's
            ' AvString.
            If Level.EndsWith(" [") Then
                Level = Strings.Left(Level, 2)
                R = D("Averages of term ###", -1).Replace("###", Strings.Left(Level, 1))
            Else
                R = T_AvData.Item(Level).AvString
            End If
            PopUpStr &= "<th>" & vbNewLine &
                         Space(Indentation + 2) & "<div class=""popup"" onclick=""togglePopup('"
            ' With Switcher on, a "t" goes before the key in both the togglePopup argument and the
            ' popup id. This keeps the ids made in the two table variants distinct while each
            ' click still matches its own content.
            If Switcher Then
                PopUpStr = PopUpStr & "t"
            End If

            PopUpStr = PopUpStr & Level & "')"">" & vbNewLine &
                         Space(Indentation + 4) & "<abbr title=""" & R & """>" & Header & "</abbr>" & vbNewLine

            PopUpStr = PopUpStr & Space(Indentation + 4) & "<div class=""popupContent"" id="""
            If Switcher Then
                PopUpStr = PopUpStr & "t"
            End If
            PopUpStr = PopUpStr & Level & """>" & vbNewLine
            ' Term popups show only the title in bold, while test popups show the output of
            ' CreateTestDetails for that test key.
            If Mid(Header, 2, 3) = ". [" Then
                PopUpStr = PopUpStr & Space(Indentation + 6) & "<strong>" & R & "</strong>" & vbNewLine
            Else
                PopUpStr &= CreateTestDetails(Level, True, Indentation + 6)

            End If
            PopUpStr &= Space(Indentation + 4) & "</div>" & vbNewLine
            PopUpStr &= Space(Indentation + 2) & "</div>" & vbNewLine
            PopUpStr &= Space(Indentation) & "</th>" & vbNewLine
        Else
            PopUpStr &= "<th class=""noPopup"">" & Header & "</th>" & vbNewLine
        End If

        Return PopUpStr
    End Function
#End Region ' CreateHeaderWithPopup

End Class
