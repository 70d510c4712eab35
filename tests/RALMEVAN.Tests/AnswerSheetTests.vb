Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports Emgu.CV
Imports Emgu.CV.Structure

''' <summary>
''' Reading a scanned answer sheet (modEmguCV) on a page drawn from the program's own geometry,
''' through the Emgu stand-in on OpenCvSharp; skipped where its native library does not load.
''' </summary>
<Collection("Program")>
Public Class AnswerSheetTests
    Private ReadOnly Program As ProgramFixture

    ''' <summary>Pixels per millimetre of the drawn scan (about 200 ppi).</summary>
    Private Const K As Single = 8

    Public Sub New(Program As ProgramFixture)
        Me.Program = Program
    End Sub

    Private Shared Function OpenCvLoads() As Boolean
        Try
            Return OpenCvSharp.Cv2.GetVersionString() <> ""
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws in black and white, as a scanner's B/W mode gives it, turned by 0.5°, the A4 page
    ''' (12.7 mm margins) of the automatic grid as CreateQuestionnaire (MainWindow.5.xaml.vb) prints
    ''' it: the frame, the ten ID circles (filled for the 1 bits, most significant first) and, per
    ''' answer, its 5 mm square and the circle below it. Marks holds the filled squares of each
    ''' question; a small letter also fills the circle (a cancelled answer). Corners gets the
    ''' frame's corners in pixels, in Rectify's order.
    ''' </summary>
    Private Function DrawSheet(ID As Integer, Marks As String(), Frame As Boolean, ByRef Corners As PointF()) As String
        Dim PageData As modEmguCV.LaTeXdata = InitialiseLaTeXData()
        Dim Bits As String = Convert.ToString(ID, 2).PadLeft(T_QuestionnaireIDBits, "0"c)
        Dim Thick As New Pen(Color.Black, 0.28F), Thin As New Pen(Color.Black, 0.14F)
        Dim Scan As String = Program.Home & "Scan.png"

        Using Page As New Bitmap(CInt(210 * K), CInt(297 * K)), G As Graphics = Graphics.FromImage(Page)
            G.Clear(Color.White)
            G.TranslateTransform(12.7F * K, 284.3F * K)
            G.ScaleTransform(K, -K)
            G.RotateTransform(0.5F)
            Corners = {New PointF(0, 271.6F), New PointF(184.6F, 271.6F), New PointF(0, 0), New PointF(184.6F, 0)}
            G.Transform.TransformPoints(Corners)
            If Frame Then G.DrawRectangle(Thick, 0, 0, 184.6F, 271.6F)
            Dim b As Integer = 0
            For Row = 3 To 0 Step -1
                For Col = 3 To 0 Step -1
                    If Row + Col < 4 Then
                        Dim Circle As New RectangleF(182.6F - 3 * Col - 1.25F, 2 + 3 * Row - 1.25F, 2.5F, 2.5F)
                        If Bits(b) = "1"c Then G.FillEllipse(Brushes.Black, Circle) Else G.DrawEllipse(Thin, Circle)
                        b += 1
                    End If
                Next
            Next
            For Q = 1 To Test.NumberOfQuestions
                For A = 1 To Len(Test.Contents(0).AnswersOrder(Q - 1))
                    Dim P As System.Windows.Point = SquareCentre(Q, A, PageData)
                    Dim Square As New RectangleF(CSng(P.X) - 2.5F, CSng(P.Y) - 2.5F, 5, 5)
                    Dim Circle As New RectangleF(CSng(P.X) - 1.25F, CSng(P.Y) - 6.0F, 2.5F, 2.5F)
                    Dim Mark As Integer = InStr(1, Marks(Q - 1), Mid(AnswerChars, A, 1), CompareMethod.Text)
                    If Mark > 0 Then G.FillRectangle(Brushes.Black, Square) Else G.DrawRectangle(Thin, Square.X, Square.Y, 5, 5)
                    If Mark > 0 AndAlso Char.IsLower(Marks(Q - 1)(Mark - 1)) Then G.FillEllipse(Brushes.Black, Circle) Else G.DrawEllipse(Thin, Circle)
                Next
            Next
            Using S As FileStream = File.Create(Scan)
                Page.Save(S, ImageFormat.Png)
            End Using
        End Using

        Return Scan
    End Function

    ''' <summary>
    ''' Runs a Private step of modEmguCV; ByRef arguments come back in Args.
    ''' </summary>
    Private Shared Function Run(Name As String, ParamArray Args As Object()) As Object
        Return GetType(modEmguCV).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Args)
    End Function

    ''' <summary>
    ''' One scan through the steps of LoadAnswersFromLocalImages's loop, in its order. That entry
    ''' point first asks for the folder in a FolderBrowserDialog, which cannot run here, so its
    ''' Private steps Otsu, HSLocateGridWithFrame, GetQuestionnaireID and GetAllAnswers are reached
    ''' here. (The loop's white edge lines are left out: the drawn page is white there.)
    ''' </summary>
    Private Shared Function ReadScan(Scan As String, ByRef ID As Integer, ByRef Answers As String) As PointF()
        Dim Grey As New Image(Of Gray, Byte)(Scan)
        ResizeTo300PPIMax(Grey)
        Grey = Grey.ThresholdBinary(New Gray(CInt(Run("Otsu", Grey))), New Gray(255))
        Dim Args As Object() = {Grey.Clone.Not, Grey, New System.Windows.Size(0.15119047619047618, 0.1069023569023569)}
        Dim RV As PointF() = Run("HSLocateGridWithFrame", Args)
        Grey = Args(1)
        If RV IsNot Nothing Then ID = Run("GetQuestionnaireID", Grey, False)
        If ID > 0 Then Answers = Run("GetAllAnswers", IndexOfQuestionnaireContent(ID, Test), Grey, False)
        Return RV
    End Function

    Private Shared Sub SetTest()
        Test = New TestData With {.NumberOfQuestions = 5, .MaxNumberOfAnswers = 5}
        For Each QID In {1, 613}
            Test.Contents.Add(New QuestionnaireContents With {.ID = QID, .AnswersOrder = New List(Of String) From {"cabed", "dbaec", "ebcad", "adebc", "bceda"}})
        Next
    End Sub

    <SkippableFact>
    Public Sub ScanFindsTheGridTheIDAndTheMarkedAnswers()
        Skip.IfNot(OpenCvLoads(), "OpenCvSharp's native library does not load here")
        SetTest()
        Dim Corners As PointF() = Nothing, ID As Integer, Answers As String = Nothing

        ' Q4 has two marks ("0"); in Q5, C is cancelled in its circle and E counts.
        Dim Grid As PointF() = ReadScan(DrawSheet(613, {"B", "", "D", "AC", "cE"}, True, Corners), ID, Answers)

        Assert.NotNull(Grid)
        For c = 0 To 3
            Assert.InRange(Grid(c).X, Corners(c).X - K, Corners(c).X + K)
            Assert.InRange(Grid(c).Y, Corners(c).Y - K, Corners(c).Y + K)
        Next
        Assert.Equal(613, ID)
        Assert.Equal("B_D0E", Answers)
    End Sub

    ''' <summary>
    ''' The answers' sheets window (WinEditAnswers) shows the stored sheet through PrepareOutputFrame,
    ''' each given answer in a box: a right one in green.
    ''' </summary>
    <SkippableFact>
    Public Sub TheShownSheetBoxesTheGivenAnswer()
        Skip.IfNot(OpenCvLoads(), "OpenCvSharp's native library does not load here")
        SetTest()
        Dim PageData As modEmguCV.LaTeXdata = InitialiseLaTeXData()
        Dim QC As QuestionnaireContents = Test.Contents(1)
        QC.GivenAnswers = "B" : QC.RightAnswers = "B"

        Dim Shown As Image(Of Bgr, Byte) = PrepareOutputFrame(New Image(Of Bgr, Byte)(1846, 2716), QC, PageData)

        ' The box's left side, half way up the row of question 1, answer B.
        Dim B As System.Windows.Point = SquareCentre(1, 2, PageData)
        Assert.Equal(255, Shown.Data(Shown.Height - 1 - CInt(10 * B.Y), CInt(10 * B.X) - 30, 1))
    End Sub

    ''' <summary>
    ''' LoadFrame's histogram stretch of a camera frame, on a uniform one as a covered lens gives.
    ''' </summary>
    <SkippableFact>
    Public Sub AUniformCameraFrameIsStretched()
        Skip.IfNot(OpenCvLoads(), "OpenCvSharp's native library does not load here")
        Dim Args As Object() = {New Image(Of Gray, Byte)(320, 200, New Gray(40))}

        Run("StretchHistogram", Args)

        Assert.Equal(0, CType(Args(0), Image(Of Gray, Byte)).Data(0, 0, 0))
    End Sub

    <SkippableFact>
    Public Sub ScanWithoutTheFrameFindsNoGrid()
        Skip.IfNot(OpenCvLoads(), "OpenCvSharp's native library does not load here")
        SetTest()
        Dim Corners As PointF() = Nothing, ID As Integer, Answers As String = Nothing

        Assert.Null(ReadScan(DrawSheet(613, {"B", "", "D", "AC", "cE"}, False, Corners), ID, Answers))
        Assert.Equal(0, ID)
    End Sub
End Class
