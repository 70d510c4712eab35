' Reads multiple-choice answer sheets from camera frames or from scanned image files, and draws
' pictures of the results. A difference-of-Gaussians edge image feeds a Hough line search in four
' margin strips, which yields the four corners of the printed grid. The page is then warped to a
' fixed 1846×2716 raster at 10 pixels per millimetre, a 10-bit questionnaire ID is read from a
' triangle of dots, and every answer square is classified. Layout positions are worked out in
' millimetres from a bottom-left origin and turned into pixels by EmguFromLaTeX. On the camera
' path an ID must be read on five frames in a row and confirmed by the user before answers are
' stored. The capture device, the camera status and two lookup tables are shared module state.
Imports System.Drawing
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports MsgBoxResult = Microsoft.VisualBasic.MsgBoxResult

''' <summary>
''' All state lives in module-level fields, so there is a single capture object (T_CaptureZ) and a
''' single camera status, and every routine here reads the shared Test and Options objects directly.
''' </summary>
Public Module modEmguCV

#Region "Constants and Enums"

    ''' <summary>
    ''' Set of characters available for answers.
    ''' </summary>
    Public Const AnswerChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' Title of the programme.
    ''' </summary>
    Public Const MainTitle As String = "RALMEVAN by John Doe"

    ''' <summary>
    ''' Largest ID for a questionnaire.
    ''' </summary>
    Public Const MaxQuestionnaireID As Integer = 999

    ''' <summary>
    ''' Network timeout.
    ''' </summary>
    Public Const NetTimeout As Integer = 15 * 1000

    ''' <summary>
    ''' Lengths in this group are millimetres of the printed layout. T_DeltaAnswers is the
    ''' horizontal step between answer squares, and T_DeltaIDBits is the step between ID dots along
    ''' both axes.
    ''' </summary>
    Public Const T_CancelRadius As Double = 1.25
    Public Const T_DeltaAnswers As Double = 7.5
    Public Const T_DeltaCancel As Double = 1.0
    Public Const T_DeltaIDBits As Double = 3.0

    ''' <summary>
    ''' Distance between the first bit of the ID and the top-left corner of the first question's left square.
    ''' </summary>
    Public Const T_IDBaseShift As Double = 2.0
    Public Const T_Margins As Double = 12.7
    ''' <summary>
    ''' Used by InitialiseLaTeXData: more than 20 questions spread the sheet over several columns.
    ''' </summary>
    Public Const T_MaxQuestionsPerColumn As Integer = 20
    ''' <summary>
    ''' Sets the size of the ID arrays in GetQuestionnaireID and also serves as the CornerSubPix
    ''' half-window in RefineSquareCorners.
    ''' </summary>
    Public Const T_QuestionnaireIDBits As Integer = 10
    Public Const T_Sleep As Integer = 149
    Public Const T_SquareSide As Double = 5.0
    ''' <summary>
    ''' The text block in millimetres; Rectify's output of 1846×2716 pixels is exactly these sizes
    ''' times T_NumberWidth.
    ''' </summary>
    Public Const T_TextHeight As Double = 271.6
    Public Const T_TextWidth As Double = 184.6
    ''' <summary>
    ''' Vertical pitch of question rows, used by SquareCentre.
    ''' </summary>
    Private Const T_DeltaQuestions As Double = 12.028
    ''' <summary>
    ''' Small calibration shifts added to every square centre in SquareCentre.
    ''' </summary>
    Private Const T_HOffset As Double = -1.3
    ''' <summary>
    ''' Besides being the width of the question-number column in SquareCentre, this value is the
    ''' pixels-per-millimetre factor in EmguFromLaTeX and PrepareOutputFrame.
    ''' </summary>
    Private Const T_NumberWidth As Double = 10.0
    ''' <summary>
    ''' Full page size in millimetres. The 297/210 ratio (about 1.414) limits the aspect ratio of
    ''' frames in CutFrame, and 297 mm at 300 ppi (about 3508 px) caps image size in
    ''' ResizeTo300PPIMax.
    ''' </summary>
    Private Const T_TotalHeight As Double = 297.0
    Private Const T_TotalWidth As Double = 210.0
    Private Const T_VOffset As Double = -1.95

    ''' <summary>
    ''' LoadAnswersFromCamera only loops while the status is Running. On exit it resets the status
    ''' to SwitchedOff, and ShuttingDown makes it discard any confirmed sheet.
    ''' </summary>
    Public Enum CameraStatus
        SwitchedOff
        Running
        ShuttingDown
    End Enum

    ''' <summary>
    ''' Filled by InitialiseLaTeXData from the current Test and read by SquareCentre. Widths are in
    ''' millimetres, counts are in questions.
    ''' </summary>
    Public Structure LaTeXdata
        Public Columns As Integer
        Public ColumnWidth As Double
        Public DeltaColumns As Double
        Public QuestionsPerColumn As Integer
        Public TotalLines As Integer
    End Structure
#End Region

#Region "Data"

    ''' <summary>
    ''' The four angles in which cameras might be rotated with respect to the standard orientation.
    ''' </summary>
    Public PiQ As Double() = {0, PI / 4, PI / 2, 3 * PI / 4}

    ''' <summary>
    ''' Status of camera (see CameraStatus).
    ''' </summary>
    Public T_CameraStatus As Integer = CameraStatus.SwitchedOff

    ''' <summary>
    ''' Source of images (Global.CAP_ - 1 to 99).
    ''' </summary>
    Public T_ImagesSource As Integer = -3

    ''' <summary>
    ''' T_PowerHistogramChanged is set to True to re-initialise the Power Histogram 
    ''' when <see cref="Options.CameraFilterPowerHistogram"/> changes.
    ''' </summary>
    Public T_PowerHistogramChanged As Boolean = False
    ''' <summary>
    ''' Created by ActivateCamera, read by LoadFrame, and disposed when a frame comes back empty or
    ''' when the camera loop ends.
    ''' </summary>
    Private T_CaptureZ As VideoCapture = Nothing
    ''' <summary>
    ''' Lookup table filled in LoadAnswersFromCamera with 17*(i\16), which reduces 256 levels to 16
    ''' evenly spread ones (for example 200 → 17*12 = 204) before the page is saved.
    ''' </summary>
    Private T_Grey4bits As New Matrix(Of Byte)(256, 1)
    ''' <summary>
    ''' S-shaped tone curve built by InitialisePowerHistogram and applied in LoadFrame only under
    ''' the same exponent condition that fills it.
    ''' </summary>
    Private T_PowerHistogram As New Matrix(Of Byte)(256, 1)

#End Region

#Region "Camera management"

    ''' <summary>
    ''' Returns "" when the source index is negative, "OK" once the device is opened, or an error
    ''' text. The camera loop draws any text other than "OK" onto a noise image in place of a frame.
    ''' </summary>
    Private Function ActivateCamera() As String

        If T_ImagesSource < 0 Then
            Return ""
        End If

        ' Releases the previous capture before a new one is opened on a changed source.
        If Not IsNothing(T_CaptureZ) Then T_CaptureZ.Dispose()

        Try
            T_CaptureZ = New VideoCapture(T_ImagesSource, VideoCapture.API.Any)
            ' These are requests; the device may deliver another size, which CutFrame and
            ' ResizeTo300PPIMax then cope with.
            T_CaptureZ.SetCaptureProperty(CapProp.FrameWidth, 1920.0)
            T_CaptureZ.SetCaptureProperty(CapProp.FrameHeight, 1080.0)
            Return "OK"

        Catch ex As Exception
            Return D("It is not possible to start:" & vbCrLf & "  ""$$$"".", -1).Replace("$$$", Options.ImagesSource) & vbCrLf & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Chooses the exponent so that the average grey becomes mid-grey. For a mean of 64 the
    ''' exponent is log(0.5)/log(64/255) ≈ 0.50, and (64/255)^0.50 ≈ 0.50, which maps to about 128.
    ''' </summary>
    Private Sub Autogamma(ByRef Grey As Image(Of Gray, Byte))

        Dim M As Gray = Grey.GetAverage

        Grey._GammaCorrect(Log(0.5) / Log(M.Intensity / 255.0))

    End Sub

    ''' <summary>
    ''' Draws a bar chart of how many marks fall in each span of width CSpan from Test.MarkMin to
    ''' Test.MarkMax, with MDColumns holding one count per span. Bars are scaled to the tallest.
    ''' Example: MarkMin 0, MarkMax 30, CSpan 4, eight columns and ImW 601 give NSpans 7.5, ColW =
    ''' Int(600/7.5) = 80 and a last column of 80*(30-28)/4 = 40 px.
    ''' </summary>
    Public Function CreateMarksDistribution(CSpan As Double, ImW As Integer, MDColumns() As Integer) As Bitmap

        Dim NColumns As Integer = MDColumns.Count
        Dim Range, Number As String
        Dim i As Integer
        Dim Colour As MCvScalar
        Dim Black As New MCvScalar(0, 0, 0)
        Dim Green As New MCvScalar(160, 255, 160)
        Dim Orange As New MCvScalar(160, 208, 255)
        Dim Red As New MCvScalar(160, 160, 255)
        Dim FontScale As Double = 1.0
        Dim ImH As Integer = 157
        ' Starting at 1 keeps the bar-height division defined when every count is zero.
        Dim MaxCount As Integer = 1
        Dim X0 As Integer = 0
        ' The bottom 32 px are kept for the range labels; bars grow upward from this row.
        Dim BaseY As Integer = ImH - 32
        Dim NSpans As Double = (Test.MarkMax - Test.MarkMin) / CSpan
        Dim ColW As Integer = CInt(Int((ImW - 1) / NSpans))
        Dim RangeSize, NumberSize As Size
        Dim Crowded As Boolean
        ' The last span can be cut short by MarkMax, so its width is the leftover marks over CSpan
        ' times ColW.
        Dim LastW As Double = ColW * (Test.MarkMax - Test.MarkMin - (NColumns - 1) * CSpan) / CSpan

        ' Find the highest column
        For i = 0 To NColumns - 1
            If MDColumns(i) > MaxCount Then MaxCount = MDColumns(i)
        Next i

        Using Img As New Image(Of Bgr, Byte)(ImW, ImH, New Bgr(255, 255, 255))

            For i = 1 To NColumns

                ' Inner ranges print as half-open "[a-b)"; the range that reaches or passes
                ' MarkMax prints closed and ends at MarkMax.
                Dim Upper As Double = Test.MarkMin + i * CSpan

                ' Label of the range of marks
                If Upper = Test.MarkMax Then
                    Range = "[" & FormatMark(Test.MarkMin + (i - 1) * CSpan, Test.MarksStep, "#") & "-" & FormatMark(Test.MarkMin + i * CSpan, Test.MarksStep, "#") & "]"
                ElseIf Upper > Test.MarkMax Then
                    Range = "[" & FormatMark(Test.MarkMin + (i - 1) * CSpan, Test.MarksStep, "#") & "-" & FormatMark(Test.MarkMax, Test.MarksStep, "#") & "]"
                Else
                    Range = "[" & FormatMark(Test.MarkMin + (i - 1) * CSpan, Test.MarksStep, "#") & "-" & FormatMark(Test.MarkMin + i * CSpan, Test.MarksStep, "#") & ")"
                End If

                ' Colour of the column
                If Test.MarkMin + i * CSpan < Test.MarkPass Then
                    Colour = Red
                ElseIf Test.MarkMin + (i - 1) * CSpan < Test.MarkPass Then
                    Colour = Orange
                Else
                    Colour = Green
                End If

                Number = Format(MDColumns(i - 1), "")
                NumberSize = CvInvoke.GetTextSize(Number, FontFace.HersheyPlain, FontScale, 1, 0)
                RangeSize = CvInvoke.GetTextSize(Range, FontFace.HersheyPlain, FontScale, 1, 0)
                ' When a label is wider than a column, only even-numbered columns get one, so
                ' neighbouring labels do not overlap.
                Crowded = RangeSize.Width > ColW

                ' Separator on the left edge of each column, in the column's colour.
                CvInvoke.Line(Img, New Point(X0 + (i - 1) * ColW, BaseY), New Point(X0 + (i - 1) * ColW, 0), Colour, 1)

                If i = NColumns Then

                    ' Last column may be narrower than the others
                    CvInvoke.Rectangle(Img, New Rectangle(X0 + (NColumns - 1) * ColW, BaseY - CInt(MDColumns(NColumns - 1) * BaseY / MaxCount), CInt(LastW), CInt(MDColumns(NColumns - 1) * BaseY / MaxCount)), Colour, -1)
                    CvInvoke.Line(Img, New Point(X0 + (NColumns - 1) * ColW, 0), New Point(X0 + (NColumns - 1) * ColW + CInt(LastW), 0), Colour, 1)

                    If RangeSize.Width / 1.5 < LastW AndAlso (Not Crowded Or NColumns Mod 2 = 0) Then
                        CvInvoke.PutText(Img, Range, New Point(X0 + (NColumns - 1) * ColW + CInt(LastW) - RangeSize.Width, ImH - RangeSize.Height), FontFace.HersheyPlain, FontScale, Black, 1, LineType.AntiAlias, False)
                    End If

                    If NumberSize.Width < LastW Then
                        ' The count sits inside the bar, two text heights below its top, but its
                        ' baseline never drops lower than one text height above BaseY, so short
                        ' bars still show their number.
                        CvInvoke.PutText(Img, Number, New Point(Min(X0 + (NColumns - 1) * ColW + CInt(LastW) - NumberSize.Width, X0 + (NColumns - 1) * ColW + CInt(LastW - NumberSize.Width) \ 2), Min(BaseY - NumberSize.Height, BaseY - CInt(MDColumns(NColumns - 1) * BaseY / MaxCount) + 2 * NumberSize.Height)), FontFace.HersheyPlain, FontScale, Black, 1, LineType.AntiAlias, False)
                    End If

                Else

                    CvInvoke.Rectangle(Img, New Rectangle(X0 + (i - 1) * ColW, BaseY - CInt(MDColumns(i - 1) * BaseY / MaxCount), ColW - 1, CInt(MDColumns(i - 1) * BaseY / MaxCount)), Colour, -1)
                    CvInvoke.Line(Img, New Point(X0 + (i - 1) * ColW, 0), New Point(X0 + (i - 1) * ColW + ColW - 1, 0), Colour, 1)

                    If RangeSize.Width < 2 * ColW AndAlso (Not Crowded Or i Mod 2 = 0) Then
                        CvInvoke.PutText(Img, Range, New Point(X0 + (i - 1) * ColW + CInt((ColW - RangeSize.Width) / 2), ImH - RangeSize.Height), FontFace.HersheyPlain, FontScale, Black, 1, LineType.AntiAlias, False)
                    End If

                    If NumberSize.Width < ColW Then
                        CvInvoke.PutText(Img, Number, New Point(X0 + (i - 1) * ColW + (ColW - NumberSize.Width) \ 2, Min(BaseY - NumberSize.Height, BaseY - CInt(MDColumns(i - 1) * BaseY / MaxCount) + 2 * NumberSize.Height)), FontFace.HersheyPlain, FontScale, Black, 1, LineType.AntiAlias, False)
                    End If

                End If

            Next i

            ' Left and right borders
            CvInvoke.Line(Img, New Point(X0, BaseY), New Point(X0, 0), Red, 1)
            ' Closing border at the real right end of the last (possibly narrower) column.
            CvInvoke.Line(Img, New Point(X0 + (NColumns - 1) * ColW + CInt(LastW), BaseY), New Point(X0 + (NColumns - 1) * ColW + CInt(LastW), 0), Green, 1)

            Return Img.ToBitmap

        End Using

    End Function

    Private Function CreateMessageWithNoise(Message As String) As Image(Of Gray, Byte)

        Dim i As Integer
        Dim Noise As New Image(Of Gray, Byte)(1782, 1260)
        ' An empty message yields no lines, so only the noise and frame are drawn.
        Dim Lines As String() = Message.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

        ' Fill with noise and leave a white frame around it
        CvInvoke.Randu(Noise, New MCvScalar(0), New MCvScalar(255))
        CvInvoke.Rectangle(Noise, New Rectangle(0, 0, 1782, 252), New MCvScalar(255), -1)
        CvInvoke.Rectangle(Noise, New Rectangle(0, 1008, 1782, 252), New MCvScalar(255), -1)
        CvInvoke.Rectangle(Noise, New Rectangle(0, 252, 252, 756), New MCvScalar(255), -1)
        CvInvoke.Rectangle(Noise, New Rectangle(1530, 252, 252, 756), New MCvScalar(255), -1)

        ' Write the message, one line at a time
        For i = 0 To Lines.Count - 1
            ' Long lines are cut to 47 characters plus "...".
            If Len(Lines(i)) > 49 Then Lines(i) = Left(Lines(i), 47) & "..."
            ' Lines are 54 px apart and centred around row 126, the middle of the top band. For
            ' one line the baseline is 126 - CInt(-0.55*27) = 141.
            CvInvoke.PutText(Noise, Lines(i), New Point(252, 126 - CInt((Lines.Count - 1.55) * 54 / 2) + i * 54), FontFace.HersheyPlain, 3, New MCvScalar(0), 2, LineType.AntiAlias, False)
        Next i

        Return Noise

    End Function

    ''' <summary>
    ''' Crops the longer side evenly so the aspect ratio is no more than 297/210. Example: a
    ''' 1920×1080 frame has a ratio of 1.778, so CutSize = CInt((1.778-1.414)*1080/2) = 196 and the
    ''' width becomes 1528.
    ''' </summary>
    Private Sub CutFrame(ByRef Grey As Image(Of Gray, Byte))

        Dim CutSize As Integer = 0
        Dim Prop As Double = Max(Grey.Width, Grey.Height) / Min(Grey.Width, Grey.Height)
        Dim PropZ As Double = T_TotalHeight / T_TotalWidth

        If Prop > PropZ Then CutSize = CInt((Prop - PropZ) * Min(Grey.Width, Grey.Height) / 2)

        If CutSize > 0 Then

            If Grey.Height > Grey.Width Then
                Grey.ROI = New Rectangle(0, CutSize, Grey.Width, Grey.Height - 2 * CutSize)
            Else
                Grey.ROI = New Rectangle(CutSize, 0, Grey.Width - 2 * CutSize, Grey.Height)
            End If

            ' Copy takes only the ROI, and the ByRef parameter lets the cropped image replace the
            ' caller's frame.
            Grey = Grey.Copy

        End If

    End Sub

    ''' <summary>
    ''' Subtracts a sigma-3 blur from a sigma-1 blur, halving both and adding 128 so the result
    ''' stays within 0..255. After a 3×3 smoothing, pixels at or below 125 (locally darker than
    ''' their surroundings by roughly six levels) become 255 and the rest 0. Thin dark strokes
    ''' therefore come out as white lines on black, which HoughLines counts as votes.
    ''' </summary>
    Private Function DifferenceOfGaussians(ByRef img As Image(Of Gray, Byte)) As Image(Of Gray, Byte)

        Dim ImgDoG As Image(Of Gray, Byte)
        Dim Gaussian1 As New Image(Of Gray, Byte)(img.Width, img.Height)
        Dim Gaussian2 As New Image(Of Gray, Byte)(img.Width, img.Height)
        Dim CutOff As New Image(Of Gray, Byte)(img.Width, img.Height, New Gray(128))

        CvInvoke.GaussianBlur(img, Gaussian1, New Size(0, 0), 1)
        CvInvoke.GaussianBlur(img, Gaussian2, New Size(0, 0), 3)
        ImgDoG = CutOff + Gaussian1 / 2 - Gaussian2 / 2
        CvInvoke.GaussianBlur(ImgDoG, ImgDoG, New Size(3, 3), 0)

        Return ImgDoG.ThresholdBinary(New Gray(125), New Gray(255)).Not

    End Function

    ''' <summary>
    ''' Returns the last folder name of a path, ignoring one trailing backslash, because the search
    ''' starts one character before the end. "C:\a\b\" and "C:\a\b" both give "b"; a path without a
    ''' backslash gives "".
    ''' </summary>
    Public Function DirectoryName(FullPath As String) As String

        Dim Start As Integer = InStrRev(FullPath, "\", Len(FullPath) - 1)
        Dim Folder As String = ""

        If Start > 0 Then
            Folder = Mid(FullPath, Start + 1)
            If Folder.EndsWith("\") Then Folder = Left(Folder, Len(Folder) - 1)
        End If

        Return Folder

    End Function

    ''' <summary>
    ''' Maps layout millimetres measured from the bottom-left of the text block to pixels from the
    ''' top-left of the rectified page. For example (2, 269.6) becomes (20, 20).
    ''' </summary>
    Private Function EmguFromLaTeX(LaTex As System.Windows.Point) As Point

        Return New Point(CInt(T_NumberWidth * LaTex.X), CInt(T_NumberWidth * (T_TextHeight - LaTex.Y)))

    End Function

    ''' <summary>
    ''' The number of decimals comes from the step's textual form: Str(1.25) is " 1.25", so the dot
    ''' at position 3 leaves two digits and the pattern is "0.00", or "0.##" with "#". Steps without
    ''' a dot give whole numbers, and more than six decimals are cut to six.
    ''' </summary>
    Public Function FormatMark(M As Double, Mstep As Double, Optional DecimalsFormat As String = "0") As String

        Dim Decimals As Integer = InStr(Str(Mstep), ".")

        ' Only "0" (keep zeros) and "#" (drop trailing zeros) are accepted; anything else falls
        ' back to "0".
        If DecimalsFormat <> "0" And DecimalsFormat <> "#" Then DecimalsFormat = "0"

        If Decimals > 0 Then
            Return Format(M, "0." & StrDup(Min(Len(Str(Mstep)) - Decimals, 6), DecimalsFormat))
        Else
            Return Format(M, "0")
        End If

    End Function

    ''' <summary>
    ''' Returns one character per question for the rectified, inverted page, where ink is bright. A
    ''' letter marks the position of the single square selected, "0" marks more than one, and "_"
    ''' marks none. A lone "_" is returned when the questionnaire has no answers at all. Both
    ''' thresholds are derived from the statistics of every square on the same sheet, so they adapt
    ''' to lighting and pen.
    ''' </summary>
    Private Function GetAllAnswers(QnIndex As Integer, ByRef Grey As Image(Of Gray, Byte), Optional ShowDebug As Boolean = False) As String

        Dim GA As System.Windows.Point = New System.Windows.Point(0.0, 0.0)
        Dim MaxGA As Double = 0.0
        Dim NQ, Na, c As Integer
        Dim Qn As Integer = 0
        Dim Aw As String = ""
        Dim DebugLabel As String = ""
        Dim AllGA, AllVR As Double()
        Dim dthA, thA, thC As Double
        Dim Totans As Integer = 0

        ' Count total number of answers
        For NQ = 1 To Test.NumberOfQuestions
            ' The length of each AnswersOrder entry is the number of squares printed for that
            ' question.
            Totans += Len(Test.Contents(QnIndex).AnswersOrder(NQ - 1))
        Next NQ
        If Totans < 1 Then Return "_"

        ' Compute GA for all answer's quadrants
        ReDim AllGA(Totans - 1), AllVR(Totans - 1)

        For NQ = 1 To Test.NumberOfQuestions
            c = Len(Test.Contents(QnIndex).AnswersOrder(NQ - 1))

            For Na = 1 To c
                ' First pass, without debug marks, so that no pixel is altered before the
                ' statistics are taken.
                Dim d As Double() = GetAnswersValues(NQ, Na, Grey)
                GA.X += d(0)
                GA.Y += d(0) * d(0)
                If d(0) > MaxGA Then MaxGA = d(0)
                AllGA(Qn) = d(1)
                AllVR(Qn) = d(2)
                Qn += 1
            Next
        Next NQ

        GA.X /= Totans
        ' Population standard deviation computed as sqrt(E[x²] - mean²), reusing GA.Y as the
        ' running sum of squares.
        GA.Y = Sqrt(GA.Y / Totans - GA.X * GA.X)
        ' Baseline threshold from the corner regions: mean plus three deviations, capped at the
        ' largest value, plus one. Example: mean 20, deviation 5, maximum 50 gives min(35, 50) + 1
        ' = 36.
        dthA = 1.0 + Min(GA.X + 3 * GA.Y, MaxGA)

        If ShowDebug Then DebugLabel = "Answer: "
        thA = GetThreshold(AllGA, dthA, DebugLabel)
        If ShowDebug Then DebugLabel = "Cancel: " Else DebugLabel = ""
        ' The threshold for the region below the square shares the same baseline but is never
        ' under 24.
        thC = Max(GetThreshold(AllVR, dthA, DebugLabel), 24)

        ' Run through all answers to find the ones marked
        For NQ = 1 To Test.NumberOfQuestions

            c = 0

            For Na = 1 To Len(Test.Contents(QnIndex).AnswersOrder(NQ - 1))
                ' Second pass in the same order as the first; with ShowDebug it also paints the
                ' sampled pixels grey.
                Dim d As Double() = GetAnswersValues(NQ, Na, Grey, ShowDebug)
                ' The Else belongs to the inner If: the first square above thA with a lower region
                ' under thC sets c to its position, and any further one sets c to -1 for good.
                If d(1) > thA And d(2) < thC Then If c = 0 Then c = Na Else c = -1
            Next

            If c = -1 Then Aw &= "0" : Continue For
            If c = 0 Then Aw &= "_" : Continue For
            ' The letter follows the printed position of the square, so the third square is always
            ' "C" whatever AnswersOrder holds.
            Aw &= Mid(AnswerChars, c, 1)

        Next NQ

        Return Aw

    End Function

    ''' <summary>
    ''' Compute the average grey values of the cancel corners, of the central dot and of the contour of a given answer.
    ''' </summary>
    ''' <returns>An array of three Doubles containing the computed values.</returns>
    Private Function GetAnswersValues(QuestionNumber As Integer, Answer As Integer, ByRef R As Image(Of Gray, Byte), Optional ShowDebug As Boolean = False) As Double()

        Dim N As Integer = 0
        Dim V As Double() = New Double(2) {}
        Dim BC, Centre As Point

        Dim X, Y As Integer
        ' Rebuilt on every call from the current Test, so the layout must match the printed sheet.
        Dim PageData As LaTeXdata = InitialiseLaTeXData()

        ' Identify the centre of the question's left square
        Centre = EmguFromLaTeX(SquareCentre(QuestionNumber, Answer, PageData))
        ' The four refined corners are averaged, so Centre holds the square's centre. All offsets
        ' below are pixels from that point, shifted 2 rows down.
        Centre = RefineSquareCorners(Centre, R)

        ' Compute grey values of cancel corners
        For Y = 37 To 62
            For X = 23 To 28
                N += 2
                V(0) += CInt(R.Data(Centre.Y + Y + 2, Centre.X - X, 0)) + R.Data(Centre.Y + Y + 2, Centre.X + X, 0)
                If ShowDebug AndAlso (X + Y) Mod 2 = 0 Then R.Data(Centre.Y + Y + 2, Centre.X - X, 0) = 128 : R.Data(Centre.Y + Y + 2, Centre.X + X, 0) = 128
            Next X
        Next Y

        If N > 0 Then V(0) /= N

        ' Compute grey values of answer's central dot
        N = 0

        ' A 39×39 block (1521 px, about 3.9 mm) inside the 50 px (5 mm) square, so the printed
        ' outline stays out of the sample.
        For Y = -19 To 19
            For X = -19 To 19
                N += 1
                V(1) += R.Data(Centre.Y + Y + 2, Centre.X + X, 0)
                If ShowDebug AndAlso (X + Y) Mod 2 = 0 Then R.Data(Centre.Y + Y + 2, Centre.X + X, 0) = 128
            Next X
        Next Y

        If N > 0 Then V(1) /= N

        ' Compute grey values of answer's contour
        N = 0
        ' A disc 48 px (4.8 mm) below the centre; the test X²+Y² < 49 keeps 145 pixels.
        BC = Centre + New Size(0, 48)

        For Y = -7 To 7
            For X = -7 To 7
                If X * X + Y * Y < 49 Then
                    N += 1
                    V(2) += R.Data(BC.Y + Y + 2, BC.X + X, 0)
                    If ShowDebug AndAlso (X + Y) Mod 2 = 0 Then R.Data(BC.Y + Y + 2, BC.X + X, 0) = 128
                End If
            Next X
        Next Y

        If N > 0 Then V(2) /= N

        Return V

    End Function

    ''' <summary>
    ''' Return the threshold that separates data in two clusters.
    ''' </summary>
    ''' <param name="V">The array of doubles to analise.</param>
    ''' <param name="ThresholdBlank">Initial value of threshold.</param>
    ''' <returns>The computed threshold.</returns>
    Private Function GetThreshold(ByRef V() As Double, ThresholdBlank As Double, Optional DebugLabel As String = "") As Double

        ' Finds a cut between low and high values. V is sorted in place (it is ByRef), the median
        ' gap between neighbours is found, and the first gap wider than 5×(median+0.5) whose upper
        ' value exceeds ThresholdBlank is taken; the threshold is the midpoint of that gap.
        ' Example: {10,11,12,13,40,42} with blank 20 gives gaps 1,1,1,27,2, median 1, limit 7.5,
        ' and a threshold of (13+40)/2 = 26.5. If no gap qualifies, 1.5×ThresholdBlank is
        ' returned.
        Dim Delta(UBound(V) - 1) As Double, i As Integer, median As Double
        Dim thv As Double = ThresholdBlank * 1.5

        ' Compute median of Delta
        Array.Sort(V)

        For i = 0 To UBound(V) - 1
            Delta(i) = V(i + 1) - V(i)
        Next

        Array.Sort(Delta)

        ' An even UBound means an odd number of gaps, so the middle one is the median; otherwise
        ' the two middle gaps are averaged.
        If UBound(Delta) Mod 2 = 0 Then
            median = Delta(UBound(Delta) \ 2)
        Else
            median = (Delta(UBound(Delta) \ 2) + Delta(UBound(Delta) \ 2 + 1)) / 2
        End If

        ' Look for first sharp change in V values that bypasses blank threshold
        For i = 0 To UBound(V) - 1
            ' Delta was sorted for the median, so the gaps are recomputed in value order here.
            Delta(i) = V(i + 1) - V(i)
            If V(i + 1) > ThresholdBlank AndAlso Delta(i) > 5.0 * (median + 0.5) Then
                thv = (V(i) + V(i + 1)) / 2
                Exit For
            End If
        Next

        Return thv

    End Function

    ''' <summary>
    ''' Reads ten dots laid out as a triangle near the bottom-right of the rectified page: row r and
    ''' column c with r+c &lt; 4, 3 mm apart. Bits are numbered from 9 down in loop order, so bit 0
    ''' is the corner dot at about pixel (1827, 2698). Each dot is averaged over a disc of 193
    ''' pixels; a dot counts as set if its average lies above the midpoint of the widest gap between
    ''' the sorted averages. Returns 0 when no gap exists or the ID is above MaxQuestionnaireID or
    ''' has no questionnaire content, so callers treat 0 as "not recognised".
    ''' </summary>
    Private Function GetQuestionnaireID(ByRef R As Image(Of Gray, Byte), Optional ShowDebug As Boolean = False) As Integer

        Dim Bit As Integer = 9
        Dim BAv(T_QuestionnaireIDBits - 1) As Double
        Dim GVar(T_QuestionnaireIDBits - 1) As Double
        Dim Bm As Point
        Dim MaxDA As Double = 0.0
        Dim ID As Integer = 0
        Dim Y, X As Integer
        Dim ColDist As Integer = 3
        Dim RowDist As Integer
        Dim Count As Integer
        Dim SumGrey As Integer
        Dim ThrID As Double
        Dim vK, fK As Integer

        ' Compute averages of unmarked bits
        For RowDist = 3 To 0 Step -1
            For ColDist = 3 To 0 Step -1
                If ColDist + RowDist < 4 Then

                    Bm = EmguFromLaTeX(New System.Windows.Point(182.6 - T_DeltaIDBits * ColDist + 0.1, 2.0 + T_DeltaIDBits * RowDist - 0.2))

                    ' Compute grey values of the bit's central dot
                    Count = 0
                    SumGrey = 0

                    For Y = -8 To 8
                        For X = -8 To 8
                            If X * X + Y * Y < 64 Then
                                SumGrey += R.Data(Bm.Y + Y, Bm.X + X, 0)
                                Count += 1
                                If ShowDebug AndAlso (X + Y) Mod 2 = 0 Then R.Data(Bm.Y + Y, Bm.X + X, 0) = 128
                            End If
                        Next X
                    Next Y

                    If Count > 0 Then
                        BAv(Bit) = SumGrey / Count
                    Else
                        BAv(Bit) = -1.0
                    End If

                    ' GVar keeps the averages by bit number because BAv is sorted next.
                    GVar(Bit) = BAv(Bit)
                    Bit -= 1
                End If
            Next ColDist
        Next RowDist

        ' Run through all bits to find their threshold
        Array.Sort(BAv)
        fK = -1

        ' The widest jump between neighbouring sorted averages separates blank dots from inked
        ' ones; if all averages are equal, fK stays -1 and the ID stays 0.
        For vK = 0 To UBound(BAv) - 1
            If BAv(vK + 1) - BAv(vK) > MaxDA Then
                MaxDA = BAv(vK + 1) - BAv(vK)
                fK = vK
            End If
        Next

        ' Compute the ID number from thresholds
        If fK >= 0 Then
            ThrID = (BAv(fK) + BAv(fK + 1)) / 2

            For vK = 0 To UBound(GVar)
                ' Example: averages above the threshold at bits 0 and 2 give ID = 1 + 4 = 5.
                If GVar(vK) > ThrID Then ID += 2 ^ vK
            Next vK

        End If

        If ID > MaxQuestionnaireID Then Return 0
        If IndexOfQuestionnaireContent(ID, Test) < 0 Then Return 0
        If IsNothing(Test.Contents(IndexOfQuestionnaireContent(ID, Test))) Then Return 0

        Return ID

    End Function

    ''' <summary>
    ''' Averages the pixels of a triangle starting 10 px behind corner C and running inward along dX
    ''' and dY while X+Y &lt; Side+8; with Side 90 this covers offsets up to about 98 px, which
    ''' takes in the whole ID dot triangle (dots 30 px apart, r+c &lt; 4). Pixels at negative
    ''' coordinates are skipped. Returns -1 for a non-positive Side.
    ''' </summary>
    Private Function HSCornerPixels(ByRef Grey As Image(Of Gray, Byte), C As Point, Side As Integer, dX As Integer, dY As Integer, Optional ShowDebug As Boolean = False) As Double

        Dim Count As Integer = 0
        Dim X, Y As Integer
        Dim Sum As Integer = 0

        If Side <= 0 Then Return -1.0

        ' If the cross is at a corner, compute average grey values for the pixels that fall
        ' in a square centred at the cross, with a side twice that of the expected coarseness
        For Y = -10 To Side - 2 + 8
            For X = -10 To Side - 2 + 8
                If (X + Y < Side + 8 AndAlso C.X + X * dX >= 0 AndAlso C.Y + Y * dY >= 0) Then
                    Count += 1
                    Sum += Grey.Data(C.Y + Y * dY, C.X + X * dX, 0)
                    If ShowDebug AndAlso (X + Y) Mod 2 = 0 Then Grey.Data(C.Y + Y * dY, C.X + X * dX, 0) = 128
                End If
            Next X
        Next Y

        If ShowDebug Then
            Grey.ROI = New Rectangle(C.X - 3 * Side \ 2, C.Y - 3 * Side \ 2, 3 * Side, 3 * Side)
            ' The debug view is shown enlarged six times and inverted; the message box after the
            ' second corner (dX < 0) pauses until the user continues.
            CvInvoke.Imshow($"Corner:{dX}", Grey.Not.Resize(6, Inter.Area))
            Grey.ROI = Nothing
            If dX < 0 Then MsgBox($"Press <Ok> to continue...", MsgBoxStyle.OkOnly, MainTitle) : CvInvoke.DestroyAllWindows()
        End If

        Return Sum / Count

    End Function

    ''' <summary>
    ''' Sign of the cross product: +1 or -1 for the two sides of the line from P1 to P2, and 0 when
    ''' P lies on it.
    ''' </summary>
    Private Function HSHalfPlane(P1 As PointF, P2 As PointF, P As PointF) As Integer
        Return Math.Sign((P2.X - P1.X) * (P.Y - P1.Y) - (P2.Y - P1.Y) * (P.X - P1.X))
    End Function

    ''' <summary>
    ''' Hough lines arrive as (rho, theta) in X and Y, with x·cosθ + y·sinθ = rho. Solving both
    ''' equations gives the crossing point with denominator sin(θ1-θ2); parallel lines return
    ''' Single.MinValue, which fails every later bounds check.
    ''' </summary>
    Private Function HSIntersection(R1 As PointF, R2 As PointF) As PointF

        Dim d As Double = Sin(R1.Y - R2.Y)

        If d <> 0.0 Then
            Return New PointF((R2.X * Sin(R1.Y) - R1.X * Sin(R2.Y)) / d, (R1.X * Cos(R2.Y) - R2.X * Cos(R1.Y)) / d)
        Else
            Return New PointF(Single.MinValue, Single.MinValue)
        End If

    End Function

    ''' <summary>
    ''' Finds the four lines framing the printed grid and returns nine points: the four refined
    ''' corners (top-left, top-right, bottom-left, bottom-right), the same corners before
    ''' refinement, and (Mul, -1) carrying the refinement half-size. As a side effect Grey is
    ''' replaced by the warped, inverted page, turned by 180° when needed. Returns Nothing whenever
    ''' a strip gives no usable line or the corners do not form a convex quadrilateral.
    ''' </summary>
    Private Function HSLocateGridWithFrame(ByRef DoG As Image(Of Gray, Byte), ByRef Grey As Image(Of Gray, Byte), MaskBorder As System.Windows.Size) As PointF()

        ' Find all intersections of lines (as given by HS = Hough Space info) where the vertical and horizontal square markers should be located,
        ' given the identification of intersections of the expected margins of the grid in the DoG image.

        ' Define some constants
        Const HS_MaxRotation As Double = PI / 64

        ' Define variables
        Dim P As New Matrix(Of Single)(4, 2)
        Dim First As Boolean = True
        Dim Horizontal As Boolean
        Dim CountLines As Integer = 0
        Dim HSLines As New List(Of HoughSpacePoint)
        Dim RawLines As New VectorOfPointF
        Dim L As Integer
        Dim RawLine As PointF
        Dim HSResult(3) As HoughSpacePoint
        Dim Vertices(3) As PointF
        Dim Vertices2(3) As PointF
        Dim Mul As Integer
        Dim Quadrants(3) As Rectangle
        Dim pK As Integer

        ' Prepare image and mask for subsequent HoughLines search
        Quadrants(0) = New Rectangle(0, CInt(MaskBorder.Height * DoG.Height), DoG.Width, CInt((1.0 - MaskBorder.Height) * DoG.Height))
        Quadrants(1) = New Rectangle(0, 0, DoG.Width, CInt((1.0 - MaskBorder.Height) * DoG.Height))
        Quadrants(2) = New Rectangle(CInt(MaskBorder.Width * DoG.Width), 0, CInt((1.0 - MaskBorder.Width) * DoG.Width), DoG.Height)
        Quadrants(3) = New Rectangle(0, 0, CInt((1.0 - MaskBorder.Width) * DoG.Width), DoG.Height)

        ' Run through the four quadrants to find where lines are located
        For hK = 0 To Quadrants.Length - 1

            Dim ImgROI As Rectangle = Quadrants(hK)
            Dim ImgDoG As Image(Of Gray, Byte) = DoG.Clone

            CvInvoke.Rectangle(ImgDoG, ImgROI, New MCvScalar(0), -1)
            ' Votes needed are a quarter of the width left between the side margins; with a border
            ' of 0.2 and a width of 1000 px that is 0.6*1000/4 = 150. The steps are 1 px and π/512
            ' rad.
            CvInvoke.HoughLines(ImgDoG, RawLines, 1, PI / 512, CInt((1.0 - 2 * MaskBorder.Width) * DoG.Width / 4))

            If IsNothing(RawLines) OrElse RawLines.Size <= 0 Then Return Nothing
            HSLines.Clear()
            ' At most the first four lines returned are examined in each strip.
            CountLines = Min(RawLines.Size - 1, 3)

            ' Run through all raw lines to identify two lines starting from the upper-right corner:
            ' one nearly horizontal (θ close to 0), the other nearly vertical (θ close to PI/2)
            ' and with unequal intersections at the side where the two quadrants meet:
            ' the square will be oriented in the trigonometric sense if the intersection with the horizontal line
            ' is higher than the intersection with the vertical line
            For pK = 0 To CountLines

                RawLine = RawLines(pK)

                If HSRawLineInLines(RawLine, HSLines, DoG.Size) Then Continue For

                ' A normal angle within π/4 of π/2 means a near-horizontal line.
                Horizontal = Abs(PiQ(2) - RawLine.Y) < PiQ(1)

                ' Strips 0 and 1 accept only horizontal lines, strips 2 and 3 only vertical ones.
                If Horizontal Xor (L > 1) Then

                    Dim RC As Double

                    If Horizontal Then
                        ' The line is crossed with the vertical line through mid-width (θ = 0), so
                        ' RC is its height as a fraction of the image; the vertical case uses the
                        ' horizontal line through mid-height and gives a fraction of the width.
                        Dim Crossing As PointF = HSIntersection(RawLine, New PointF(DoG.Width \ 2, 0.0))
                        RC = Crossing.Y / DoG.Height
                    Else
                        Dim Crossing As PointF = HSIntersection(RawLine, New PointF(DoG.Height \ 2, CSng(PiQ(2))))
                        RC = Crossing.X / DoG.Width
                    End If

                    If (RC >= 0.0 And RC <= 1.0) Then
                        ' A second line is kept when its angle is within π/64 of the first and its
                        ' crossing within 15.875/210 (about 0.076) of it, or when both limits are
                        ' exceeded; the other mixes are dropped.
                        If HSLines.Count = 0 OrElse (Abs(HSLines(0).P.Y - RawLine.Y) > HS_MaxRotation Xor Abs(HSLines(0).Z - RC) < 15.875 / Min(T_TotalHeight, T_TotalWidth)) Then
                            HSLines.Add(New HoughSpacePoint(Horizontal, RawLine, RC))
                        End If
                    End If
                End If

                If HSLines.Count > 1 Then Exit For

            Next pK

            Select Case HSLines.Count
                Case 1
                    HSResult(L) = HSLines(0)
                Case 2
                    ' Of two lines, the top and left strips (First = True) take the larger
                    ' fraction and the bottom and right strips take the smaller one; in every
                    ' strip this is the line nearer the page centre.
                    If HSLines(0).Z > HSLines(1).Z Then
                        If First Then HSResult(L) = HSLines(0) Else HSResult(L) = HSLines(1)
                    Else
                        If First Then HSResult(L) = HSLines(1) Else HSResult(L) = HSLines(0)
                    End If
                Case Else
                    Return Nothing
            End Select

            First = Not First
            L += 1

        Next hK

        ' Compute intersection of lines, check that points are within display and are far enough from each other

        For pK = 0 To 3

            ' pK\2 picks top or bottom and 2 + pK Mod 2 picks left or right, which gives the
            ' corner order top-left, top-right, bottom-left, bottom-right expected by Rectify.
            Vertices(pK) = HSIntersection(HSResult(pK \ 2).P, HSResult(2 + pK Mod 2).P)

            If Vertices(pK).X < 0 Or Vertices(pK).Y < 0 Or Vertices(pK).X >= DoG.Width Or Vertices(pK).Y >= DoG.Height Then Return Nothing

            Vertices2(pK) = Vertices(pK)

        Next pK

        ' Refine corners locations

        For pK = 0 To 3
            P(pK, 0) = Vertices(pK).X
            P(pK, 1) = Vertices(pK).Y
            Vertices2(pK) = Vertices(pK)
        Next pK

        ' The search half-window grows with the image: a 1080 px short side gives 1080\90 = 12, a
        ' 25×25 window.
        Mul = Max(1, Min(DoG.Width, DoG.Height) \ 90)
        CvInvoke.CornerSubPix(DoG, P, New Size(Mul, Mul), New Size(-1, -1), New MCvTermCriteria(42, 0.001))

        For pK = 0 To 3
            Vertices(pK).X = P(pK, 0)
            Vertices(pK).Y = P(pK, 1)
        Next pK

        ' For a convex quadrilateral each diagonal must put the other two corners on opposite
        ' sides; a product of zero or more means a crossed or degenerate shape.
        If HSHalfPlane(Vertices(0), Vertices(3), Vertices(1)) * HSHalfPlane(Vertices(0), Vertices(3), Vertices(2)) >= 0 _
        Or HSHalfPlane(Vertices(1), Vertices(2), Vertices(0)) * HSHalfPlane(Vertices(1), Vertices(2), Vertices(3)) >= 0 _
        Then Return Nothing

        ' Because Grey is ByRef, the caller now holds the 1846×2716 page with ink bright, which
        ' GetQuestionnaireID and GetAllAnswers both read.
        Grey = Rectify(Grey, Vertices).Not

        Using Rctf As Image(Of Gray, Byte) = Rectify(DoG, Vertices)

            Dim t As Double = HSCornerPixels(Rctf, EmguFromLaTeX(New System.Windows.Point(2, 269.6)), 90, 1, 1)

            ' Ink density in the top-left triangle is compared with the one covering the ID dots
            ' at the bottom-right; when the top-left holds more ink the page is upside down and
            ' only Grey is turned. The returned corners are not changed.
            If t > HSCornerPixels(Rctf, EmguFromLaTeX(New System.Windows.Point(182.6, 2)), 90, -1, -1) Then CvInvoke.Rotate(Grey, Grey, RotateFlags.Rotate180)

        End Using

        Return {Vertices(0), Vertices(1), Vertices(2), Vertices(3), Vertices2(0), Vertices2(1), Vertices2(2), Vertices2(3), New PointF(Mul, -1)}

    End Function

    ''' <summary>
    ''' Two lines count as the same when they share orientation, their angles differ by less than
    ''' π/32 and their relative crossings by less than 6.35/297 (about 0.021), measured as in
    ''' HSLocateGridWithFrame.
    ''' </summary>
    Private Function HSRawLineInLines(ByRef RawLine As PointF, ByRef Lines As List(Of HoughSpacePoint), FrameSize As Size) As Boolean

        Dim Horizontal As Boolean = Abs(PiQ(2) - RawLine.Y) < PiQ(1)
        Dim RC As Double

        ' Compute the distance of the line's intersection with the margins accordingly to the line orientation
        If Horizontal Then
            Dim p As PointF = HSIntersection(RawLine, New PointF(CSng(FrameSize.Width / 2), 0.0))
            RC = p.Y / FrameSize.Height
        Else
            Dim p As PointF = HSIntersection(RawLine, New PointF(CSng(FrameSize.Height / 2), CSng(PiQ(2))))
            RC = p.X / FrameSize.Width
        End If

        ' Search all lines already found for a similar one: if found, return True, else return False
        For Each L As HoughSpacePoint In Lines
            If Horizontal = L.Horizontal AndAlso Abs(RawLine.Y - L.P.Y) < PI / 32 AndAlso Abs(RC - L.Z) < 6.35 / Max(T_TotalHeight, T_TotalWidth) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Shows one window combining the DoG image (inverted to dark strokes on white, with the grid
    ''' outline and optional refinement boxes) and the rectified page scaled to the same height,
    ''' separated by a black gap. A label box over the gap shows the ID or a failure note, and an
    ''' optional message is written across the top.
    ''' </summary>
    Private Sub HSShowImages(ByRef Grey As Image(Of Gray, Byte), ByRef DoG As Image(Of Gray, Byte), ID As Integer, Rotated As Boolean, GridColour As Integer, Message As String, RV() As PointF, Title As String,
                             Optional ShowDebug As Boolean = False, Optional RVold() As PointF = Nothing, Optional RefinementHalfSize As Integer = 0)

        Dim Conv As Image(Of Bgr, Byte) = DoG.Convert(Of Bgr, Byte)().Not
        ' Line thickness rises by 1 for every 320 px of the shorter side.
        Dim S As Integer = Max(1, Min(DoG.Width, DoG.Height) \ 320)
        Dim i As Integer

        ' 0) Define default size of fonts
        Dim FSz As Double = 1.0, TSz As Integer
        Dim M1 As Integer, TextColour As MCvScalar
        Dim IDText As String = D("ID not recognised.", -1)

        ' 1) Show colour corrections for old coordinates of square corners
        If ShowDebug AndAlso RefinementHalfSize > 0 AndAlso Not IsNothing(RVold) Then

            For K = 0 To 3
                CvInvoke.Rectangle(Conv, New Rectangle(CInt(RVold(K).X - RefinementHalfSize), CInt(RVold(K).Y - RefinementHalfSize), 2 * RefinementHalfSize + 1, 2 * RefinementHalfSize + 1), New MCvScalar(255, 0, 0), Max(1, S \ 2))
            Next

        End If

        ' 2) Show new cartesian grid in checked colour (white-dark blue or white-green)
        If Not IsNothing(RV) Then
            For i = 0 To 3
                ' GridColour runs from 0 to 255; the BGR colour (0, G, 255-G) goes from red to
                ' green, so with Nf = 3 the value is CInt(127.5) = 128, halfway.
                CvInvoke.Line(Conv, Point.Round(RV(i)), Point.Round(RV((i + 1) Mod 4)), New MCvScalar(0, GridColour, 255 - GridColour), S)
            Next i
        End If

        If Rotated Then
            Using Ci As New Image(Of Bgr, Byte)(Conv.Height, Conv.Width)
                CvInvoke.Rotate(Conv, Ci, RotateFlags.Rotate90CounterClockwise)
                ' Cloned because Ci is disposed when the Using block ends.
                Conv = Ci.Clone
            End Using
        End If

        ' Prepare an image for export
        Using Wh As Image(Of Bgr, Byte) = Grey.Not().Convert(Of Bgr, Byte)().Resize(Conv.Height / Grey.Height, Inter.Area)

            M1 = (Conv.Width + Wh.Width) \ 120
            ' The ROI makes CopyTo write the DoG panel into the left part of the black canvas; the
            ' next ROI places the page after the gap M1.
            Dim Img As New Image(Of Bgr, Byte)(Conv.Width + M1 + Wh.Width, Conv.Height, New Bgr(0, 0, 0)) With {.ROI = New Rectangle(0, 0, Conv.Width, Conv.Height)}
            Conv.CopyTo(Img)
            Img.ROI = New Rectangle(Conv.Width + M1, 0, Wh.Width, Conv.Height)
            Wh.CopyTo(Img)

            ' Retrieve the questionnaire's ID, or show the message
            Dim Sz As Size

            If String.IsNullOrEmpty(Message) Then
                If ID > 0 Then IDText = D("ID:", -1) & " " & Format(ID, "000")
            Else

                ' Determine optimal font size for the first line
                Sz = CvInvoke.GetTextSize(Message, FontFace.HersheyPlain, FSz, CInt(3 * FSz / 2), 0)
                ' Font scale grows by 10% per step until the message spans at least 80% of the
                ' window width.
                Do While Sz.Width < 0.8 * Img.Width
                    FSz *= 1.1
                    Sz = CvInvoke.GetTextSize(Message, FontFace.HersheyPlain, FSz, CInt(3 * FSz / 2), 0)
                Loop

                ' Show message
                CvInvoke.PutText(Img, Message, New Point(Max(0, (Wh.Width - Sz.Width) \ 2), Max(0, (Wh.Height - Sz.Height) \ 3)), FontFace.HersheyPlain, FSz, New MCvScalar(0, 0, 128), CInt(3 * FSz / 2), LineType.EightConnected, False)

            End If

            FSz = 1.0
            Sz = CvInvoke.GetTextSize(IDText, FontFace.HersheyPlain, FSz, CInt(3 * FSz / 2), 0)
            Do While Sz.Width < 0.6 * Img.Width
                FSz *= 1.1
                Sz = CvInvoke.GetTextSize(IDText, FontFace.HersheyPlain, FSz, CInt(3 * FSz / 2), 0)
            Loop

            ' Padding around the ID text is one sixteenth of its width.
            TSz = Sz.Width \ 16

            ' Add identified ID
            Img.ROI = New Rectangle(Conv.Width + M1 \ 2 - Sz.Width \ 2 - TSz, (Img.Height - Sz.Height) \ 2, Sz.Width + 2 * TSz, Sz.Height + TSz)
            ' The failure text keeps its initial value unless an ID above 0 was given, so this
            ' comparison picks the red box with yellow text.
            If IDText = D("ID not recognised.", -1) Then
                Img.SetValue(New Bgr(0, 0, 255))
                TextColour = New MCvScalar(0, 255, 255)
            Else
                Img.SetValue(New Bgr(255, 0, 0))
                TextColour = New MCvScalar(0, GridColour, 255 - GridColour)
            End If
            CvInvoke.PutText(Img, IDText, New Point(TSz, Sz.Height + TSz \ 2), FontFace.HersheyPlain, FSz, TextColour, CInt(3 * FSz / 2), LineType.EightConnected, False)

            Img.ROI = Nothing

            ' The window is scaled to fit 75% of the primary screen in both directions and then
            ' corrected by MagnifyingFactor.
            CvInvoke.Imshow($"{D("Import answers from ""$$$"" - ", -1).Replace("$$$", Options.ImagesSource).Replace("LocalImages", D("Local images", -1)).Replace("AndroidData", D("Android device", -1))}{Title}", Img.Resize(MagnifyingFactor * Min(0.75 * System.Windows.SystemParameters.PrimaryScreenHeight / Img.Height, 0.75 * System.Windows.SystemParameters.PrimaryScreenWidth / Img.Width), Inter.Area))

        End Using

    End Sub

    ''' <summary>
    ''' Linear search returning the first position with a matching ID, or -1.
    ''' </summary>
    Public Function IndexOfQuestionnaireContent(QID As Integer, ByRef T As TestData) As Integer

        For i As Integer = 0 To T.Contents.Count - 1
            If T.Contents(i).ID = QID Then Return i
        Next i

        Return -1

    End Function

    ''' <summary>
    ''' Example: 45 questions give (44)\20+1 = 3 columns and 5*(1+44\3\5) = 15 rows per column, so
    ''' rows are rounded up to a multiple of five. With five answers per question a column is
    ''' 15+4*7.5 = 45 mm wide and columns are 56.889 mm apart.
    ''' </summary>
    Public Function InitialiseLaTeXData() As LaTeXdata

        Dim PageData As LaTeXdata

        ' Set number of columns of questions
        PageData.Columns = (Test.NumberOfQuestions - 1) \ T_MaxQuestionsPerColumn + 1
        PageData.ColumnWidth = 15 + (Test.MaxNumberOfAnswers - 1) * T_DeltaAnswers
        PageData.DeltaColumns = PageData.ColumnWidth + 11.889
        If PageData.Columns = 1 Then
            PageData.QuestionsPerColumn = Test.NumberOfQuestions
            PageData.TotalLines = Test.NumberOfQuestions
        Else
            PageData.QuestionsPerColumn = 5 * (1 + (Test.NumberOfQuestions - 1) \ PageData.Columns \ 5)
            PageData.TotalLines = PageData.QuestionsPerColumn
        End If

        Return PageData

    End Function

    ''' <summary>
    ''' Builds a curve symmetric around mid-grey: an exponent above 1 pushes darks down and lights
    ''' up, below 1 flattens them. With exponent 2, level 64 maps to 127.5*(0.502)² ≈ 32 and level
    ''' 191 to about 223. For 0, negative values or 1 the table is left as it was and LoadFrame
    ''' skips it.
    ''' </summary>
    Private Sub InitialisePowerHistogram()

        ' Prepare PowerHistogram's Matrix to filter camera's frames
        If Options.CameraFilterPowerHistogram > 0.0 And Options.CameraFilterPowerHistogram <> 1.0 Then
            For C As Integer = 0 To 255
                Dim Level As Double = C / 255.0
                If Level < 1 / 2 Then
                    T_PowerHistogram(C, 0) = 255 / 2 * Pow(2 * Level, Options.CameraFilterPowerHistogram)
                Else
                    T_PowerHistogram(C, 0) = 255 - 255 / 2 * Pow(2 - 2 * Level, Options.CameraFilterPowerHistogram)
                End If
            Next C
        End If

        ' Cleared after any rebuild so the camera loop only redoes it when the option changes
        ' again.
        T_PowerHistogramChanged = False

    End Sub

    ''' <summary>
    ''' Runs the camera loop until five processed frames in a row yield the same valid ID and the
    ''' user confirms, the source turns into a non-camera one, the status stops being Running, or
    ''' LoadFrame returns Nothing. Only then are the answers read from the last rectified frame, the
    ''' page saved as a 16-level PNG, and the questionnaire's GivenAnswers updated. Returns a
    ''' one-element array when nothing was imported, else the message and the ID.
    ''' </summary>
    Public Function LoadAnswersFromCamera(TestID As String, Title As String) As String()

        Const Frames4Ok As Integer = 5

        Dim R As String = "OK"
        Dim RV As PointF()
        ' A non-empty image so the loop test passes on the first round.
        Dim Grey As New Image(Of Gray, Byte)(320,200)
        Dim T As Integer
        Dim Recipient As String = ""
        Dim Nf As Integer = 0
        Dim Prec As New Image(Of Gray, Byte)(0, 0)
        ' Both fractions are the same 42 mm: 0.2 of the 210 mm width and 42/297 of the 297 mm
        ' height.
        Dim Margins As New System.Windows.Size(0.2, 0.1414141414141414)
        Dim Source As String = ""
        Dim oldID As Integer = 0
        Dim Aw As String
        Dim Rotated As Boolean = False
        Dim ImgROI As Rectangle

        For i = 0 To 255
            T_Grey4bits(i, 0) = 17 * (i \ 16)
        Next

        InitialisePowerHistogram()

        Do While Not IsNothing(Grey) And Options.ImagesSource <> "LocalImages" And Options.ImagesSource <> "AndroidData" And Nf < Frames4Ok And T_CameraStatus = CameraStatus.Running

            ' Source starts empty, so the camera is opened on the first pass and reopened whenever
            ' the chosen source changes.
            If Options.ImagesSource <> Source Then
                Source = Options.ImagesSource
                CvInvoke.DestroyAllWindows
                R = ActivateCamera()
            End If

            If T_PowerHistogramChanged Then InitialisePowerHistogram()

            ' Any result other than "OK" shows that text on a noise image, which goes through the
            ' same pipeline as a frame.
            If R = "OK" Then Grey = LoadFrame() Else Grey = CreateMessageWithNoise(R)

            If Not IsNothing(Grey) Then

                ResizeTo300PPIMax(Grey)

                ' Frames are turned to portrait to match the page; Rotated stays set so the
                ' display can turn its DoG panel back.
                If Grey.Width > Grey.Height Then
                    Using Gr As New Image(Of Gray, Byte)(Grey.Height, Grey.Width)
                        CvInvoke.Rotate(Grey, Gr, RotateFlags.Rotate90Clockwise)
                        Grey = Gr.Clone
                    End Using
                    Rotated = True
                End If

                If Prec.Size <> Grey.Size Then
                    Prec = New Image(Of Gray, Byte)(Grey.Width, Grey.Height, New Gray(0))
                    ' The mask and ImgROI are built again whenever the frame's size changes.
                    ImgROI = New Rectangle(CInt(Margins.Width * Prec.Width), CInt(Margins.Height * Prec.Height), CInt((1.0 - 2 * Margins.Width) * Prec.Width), CInt((1.0 - 2 * Margins.Height) * Prec.Height))
                    ' The mask holds 31 inside the central area and is added to the DoG only for
                    ' display.
                    CvInvoke.Rectangle(Prec, ImgROI, New MCvScalar(31), -1)
                End If

                Using ImgDoG As Image(Of Gray, Byte) = DifferenceOfGaussians(Grey)
                    Using UnmaskedDoG As Image(Of Gray, Byte) = ImgDoG.Clone

                        ' The central area is blanked so that only the margin strips feed the line
                        ' search. UnmaskedDoG keeps the unmasked DoG for display.
                        CvInvoke.Rectangle(ImgDoG, ImgROI, New MCvScalar(0), -1)

                        RV = HSLocateGridWithFrame(ImgDoG, Grey, Margins)

                        If IsNothing(RV) Then

                            T = 0
                            Nf = 0
                            ' Grey is replaced by a plain grey page so the next round still has an
                            ' image and the right panel shows nothing stale.
                            Grey = New Image(Of Gray, Byte)(1846, 2716, New Gray(63))
                            Dim G As New Image(Of Gray, Byte)(1846, 2716, New Gray(63))
                            HSShowImages(G, UnmaskedDoG + Prec, T, Rotated, CInt(255 * (Nf - 1) / 4), D("Grid not found.", -1), Nothing, Title)

                        Else

                            T = GetQuestionnaireID(Grey)

                            If T > 0 Then
                                ' A different ID restarts the count at 1 and becomes the new
                                ' reference. The count stops at Frames4Ok.
                                If T = oldID Then Nf = Min(Nf + 1, Frames4Ok) Else Nf = 1 : oldID = T
                            Else
                                Nf = 0
                                oldID = 0
                            End If

                            ' Corners are reordered to top-left, top-right, bottom-right,
                            ' bottom-left so the outline is drawn around the quadrilateral rather
                            ' than across it.
                            HSShowImages(Grey, UnmaskedDoG + Prec, T, Rotated, CInt(255 * (Nf - 1) / 4), "", New PointF() {RV(0), RV(1), RV(3), RV(2)}, Title, False, New PointF() {RV(4), RV(5), RV(7), RV(6)}, CInt(RV(8).X))

                        End If

                    End Using
                End Using

                Try
                    ' Lets the message loop run between frames so windows repaint and other
                    ' handlers can act, including ones that change T_CameraStatus or the options;
                    ' any exception is swallowed.
                    System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception
                End Try

                Thread.Sleep(21)

                ' Cancelling resets the count, so the same sheet must again be read on five frames
                ' before the next prompt.
                If Nf = Frames4Ok Then

                    If IsNothing(Test.Contents(IndexOfQuestionnaireContent(T, Test)).Student) Then
                        Recipient = D("ID:", -1) & " " & Format(T, "000")
                    Else
                        Recipient = D("questionnaire of ""$$$""", -1).Replace("$$$", Test.Contents(IndexOfQuestionnaireContent(T, Test)).Student.FamilyName & ", " & Test.Contents(IndexOfQuestionnaireContent(T, Test)).Student.GivenName)
                    End If

                    If MsgBox(D("Found $$$." & vbCrLf & "Import answers?", -1).Replace("$$$", Recipient), MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then Nf = 0

                End If

            End If

        Loop

        CvInvoke.DestroyAllWindows
        ' A shutdown request overrides a confirmed sheet so nothing is imported.
        If T_CameraStatus = CameraStatus.ShuttingDown Then Nf = 0
        T_CameraStatus = CameraStatus.SwitchedOff
        If Not IsNothing(T_CaptureZ) Then T_CaptureZ.Dispose()

        If Nf = Frames4Ok Then

            ' Grey is still the rectified, inverted page from the frame that was confirmed.
            Aw = GetAllAnswers(IndexOfQuestionnaireContent(T, Test), Grey)
            ' Quantised to 16 levels and inverted back to dark ink before saving as ID plus a
            ' three-digit number, for example ID005.png.
            CvInvoke.Lut(Grey, T_Grey4bits, Grey)
            Grey.Not.Save($"{Options.PathCourse}ESCVtest {TestID}\ID{Format(T, "000")}.png")
            ' The answers are written only when they differ from those already stored.
            If Not (Test.Contents(IndexOfQuestionnaireContent(T, Test)).GivenAnswers = Aw) Then Test.Contents(IndexOfQuestionnaireContent(T, Test)).GivenAnswers = Aw
            Return {D("Answers imported from camera for $$$.", -1).Replace("$$$", Recipient), Format(T, "")}

        Else

            Return {D("No answers imported from camera.", -1)}

        End If

    End Function

    ''' <summary>
    ''' Lets the user pick a folder and processes every image of one extension in it. Each image is
    ''' binarised, its grid found and warped, its ID read and its answers stored. Returns a count
    ''' line "imported/recognised", where nImported counts questionnaires whose answers changed, and
    ''' a line naming the files whose ID could not be read.
    ''' </summary>
    Public Function LoadAnswersFromLocalImages(TestID As String) As String()

        Dim BadID As New List(Of String)
        Dim RV As PointF()
        Dim R As String
        Dim Prec As New Image(Of Gray, Byte)(0, 0)
        ' Both fractions are the same 31.75 mm of the 210 mm width and 297 mm height.
        Dim Margins As New System.Windows.Size(0.15119047619047618, 0.1069023569023569)
        Dim ai As String = ""
        Dim T, nFiles, nImported As Integer

        nFiles = 0
        nImported = 0

        Using FDia As New FolderBrowserDialog() With
            {
                .Description = D("Folder containing scans of answers' sheets (*.bmp, *.jpg, *.png):", -1),
                .SelectedPath = Options.PathScans,
                .ShowNewFolderButton = False
            }

            If FDia.ShowDialog() = DialogResult.OK Then
                R = FDia.SelectedPath
                If Not R.EndsWith("\") Then R &= "\"
                Options.PathScans = R
            Else
                ' A cancelled dialog returns a single empty string.
                Return {""}
            End If

        End Using

        ' Only one extension is processed, and the later checks win: a folder holding both .jpg
        ' and .png files is read for .png only.
        If Directory.EnumerateFiles(Options.PathScans, "*.jpeg").Count > 0 Then ai = "*.jpeg"
        If Directory.EnumerateFiles(Options.PathScans, "*.jpg").Count > 0 Then ai = "*.jpg"
        If Directory.EnumerateFiles(Options.PathScans, "*.bmp").Count > 0 Then ai = "*.bmp"
        If Directory.EnumerateFiles(Options.PathScans, "*.png").Count > 0 Then ai = "*.png"

        If String.IsNullOrEmpty(ai) Then
            Return {D("No scan of answers' sheets found in the selected folder.", -1)}
        End If

        Try

            For Each ai In Directory.EnumerateFiles(Options.PathScans, ai)

                Dim Grey As New Image(Of Gray, Byte)(ai)
                ResizeTo300PPIMax(Grey)

                If Not IsNothing(Grey) Then

                    ' Images whose shorter side is 412 px or less are skipped silently and appear
                    ' in neither count.
                    If Min(Grey.Width, Grey.Height) > 412 Then

                        If Grey.Width > Grey.Height Then
                            Using Gr As New Image(Of Gray, Byte)(Grey.Height, Grey.Width)
                                CvInvoke.Rotate(Grey, Gr, RotateFlags.Rotate90Clockwise)
                                Grey = Gr.Clone
                            End Using
                        End If

                        ' Otsu's level splits the scan into pure black and white, and the rest of
                        ' the pipeline sees only 0 and 255.
                        Grey = Grey.ThresholdBinary(New Gray(Otsu(Grey)), New Gray(255))

                        ' A 7 px white border keeps black areas from touching the image edges
                        ' before the line search.
                        CvInvoke.Line(Grey, New Point(0, 0), New Point(Grey.Width - 1, 0), New MCvScalar(255), 7)
                        CvInvoke.Line(Grey, New Point(Grey.Width - 1, 0), New Point(Grey.Width - 1, Grey.Height - 1), New MCvScalar(255), 7)
                        CvInvoke.Line(Grey, New Point(Grey.Width - 1, Grey.Height - 1), New Point(0, Grey.Height - 1), New MCvScalar(255), 7)
                        CvInvoke.Line(Grey, New Point(0, Grey.Height - 1), New Point(0, 0), New MCvScalar(255), 7)

                        ' The inverted binary scan takes the place of the DoG image: strokes
                        ' become white, which HoughLines counts as votes.
                        Using InvertedScan As Image(Of Gray, Byte) = Grey.Clone.Not
                            RV = HSLocateGridWithFrame(InvertedScan, Grey, Margins)

                            If IsNothing(RV) Then
                                T = 0
                            Else
                                T = GetQuestionnaireID(Grey, False)
                            End If
                        End Using

                        If T > 0 Then
                            Dim Aw As String = GetAllAnswers(IndexOfQuestionnaireContent(T, Test), Grey)
                            Grey.Not.Save($"{Options.PathCourse}ESCVtest {TestID}\ID{Format(T, "000")}.png")
                            nFiles += 1
                            ' With the TrashRawScans option the processed scan goes to the recycle
                            ' bin once its page has been saved.
                            If Options.TrashRawScans Then FileIO.FileSystem.DeleteFile(ai, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
                            If Not (Test.Contents(IndexOfQuestionnaireContent(T, Test)).GivenAnswers = Aw) Then Test.Contents(IndexOfQuestionnaireContent(T, Test)).GivenAnswers = Aw : nImported += 1
                        Else
                            BadID.Add($"""{ai}""")
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            ' Any exception ends the whole folder loop; the counts and bad-ID list so far are
            ' still reported.
            Beep()
        End Try

        If BadID.Count = 0 Then
            ai = ""
        Else
            ai = D("It was not possible to read the ID of:", -1)
            For Each b In BadID
                ai &= " " & b & ","
            Next
            ' The trailing comma of the list is turned into a full stop.
            If ai.EndsWith(",") Then ai = Left(ai, Len(ai) - 1) & "."
        End If

        Return {D("Answers' sheets imported: #I#/#F#.", -1).Replace("#I#", Format(nImported, "")).Replace("#F#", Format(nFiles, "")), ai}

    End Function

    ''' <summary>
    ''' Grabs one frame, converts it to grey, crops it to page proportions and applies the enabled
    ''' filters in a fixed order: autogamma, linear stretch, then the power curve. An empty frame
    ''' disposes the capture and returns a noise image with an error text. After an exception with
    ''' no My.Application the function returns Nothing, which ends the camera loop.
    ''' </summary>
    Private Function LoadFrame() As Image(Of Gray, Byte)

        Dim Grey As Image(Of Gray, Byte) = Nothing

        Try
            If Not IsNothing(T_CaptureZ) Then
                Using M As Mat = T_CaptureZ.QueryFrame
                    If Not IsNothing(M) Then
                        Grey = M.ToImage(Of Gray, Byte)(False)
                    Else
                        T_CaptureZ.Dispose()
                        Return CreateMessageWithNoise(D("It is not possible to get frames from:" & vbCrLf & "  ""$$$"".", -1).Replace("$$$", Options.ImagesSource))
                    End If
                End Using
            Else
                Return CreateMessageWithNoise(D("It is not possible to get frames from:" & vbCrLf & "  ""$$$"".", -1).Replace("$$$", Options.ImagesSource))
            End If
        Catch ex As Exception
            If Not IsNothing(My.Application) Then Return CreateMessageWithNoise(D("It is not possible to get frames from:" & vbCrLf & "  ""$$$"".", -1).Replace("$$$", Options.ImagesSource) & vbCrLf & ex.Message)
        End Try

        If Not IsNothing(Grey) Then
            CutFrame(Grey)
            If Options.CameraFilterAutogamma Then Autogamma(Grey)
            If Options.CameraFilterStretchHistogram Then StretchHistogram(Grey)
            If Options.CameraFilterPowerHistogram > 0.0 And Options.CameraFilterPowerHistogram <> 1.0 Then CvInvoke.Lut(Grey, T_PowerHistogram, Grey)
        End If

        Return Grey

    End Function

    ''' <summary>
    ''' Ratio of two DPI values in the current user's registry, with 96 taken when a value is
    ''' missing or zero; for example 144/96 gives 1.5.
    ''' </summary>
    Private Function MagnifyingFactor() As Double

        Dim CurDPI As Double = Val(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\ThemeManager", "LastLoadedDPI", "96"))
        Dim OldDPI As Double = Val(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\Microsoft\Windows\CurrentVersion\ThemeManager", "LastLoadedPPI", "96"))

        If CurDPI = 0.0 Then CurDPI = 96.0
        If OldDPI = 0.0 Then OldDPI = 96.0

        Return CurDPI / OldDPI

    End Function

    ''' <summary>
    ''' Compute the (sub)image's threshold to separate white from black pixels
    ''' </summary>
    ''' <param name="R">Your image</param>
    ''' <returns>Threshold</returns>
    Private Function Otsu(ByRef R As Image(Of Gray, Byte)) As Integer

        Dim h(255) As Integer

        ' Compute grey frequencies
        For Col = 0 To R.Width - 1
            For Row = 0 To R.Height - 1
                h(R.Data(Row, Col, 0)) += 1
            Next
        Next

        Dim total As Integer = R.Width * R.Height
        Dim thrh As Integer = 127                               ' lower the threshold, larger the number of background pixels
        Dim maxvar As Single = 0.0
        Dim psum(255) As Single
        Dim prob(255) As Single
        Dim qrob(255) As Single

        qrob(0) = h(0) / total
        psum(0) = 0.0F

        For k = 0 To 255
            prob(k) = h(k) / total
            If k > 0 Then
                qrob(k) = qrob(k - 1) + prob(k)
                psum(k) = psum(k - 1) + k * prob(k)
            End If
        Next

        For k1 = 0 To 255

            Dim var As Single = (psum(255) * qrob(k1) - psum(k1)) ^ 2 / (qrob(k1) * (1 - qrob(k1)))

            If var > maxvar Then
                maxvar = var
                thrh = k1
            End If
        Next

        Return thrh

    End Function

    ''' <summary>
    ''' Draws on a copy of InputFrame one box per question: blue around the whole row when nothing
    ''' was marked, red around the row for multiple marks, and around the chosen square green when
    ''' it matches RightAnswers and red otherwise. Positions come from SquareCentre at 10 px per
    ''' millimetre, padded by 30 px, which is half the 50 px square plus 5. With four answers a row
    ''' box is 3*75 + 60 + 1 = 286 px wide.
    ''' </summary>
    Public Function PrepareOutputFrame(ByRef InputFrame As Image(Of Bgr, Byte), ByRef QC As QuestionnaireContents, ByRef PageData As LaTeXdata) As Image(Of Bgr, Byte)

        Dim Below As Image(Of Bgr, Byte)

        Below = InputFrame.Clone

        Dim Aw As String
        Dim TL As Point, WZ As Size
        Dim R, L, Count As Integer
        Dim Colour As MCvScalar

        L = Len(QC.GivenAnswers)

        For R = 1 To L
            Aw = Mid(QC.GivenAnswers, R, 1)
            ' The square count comes from the stored content with the same ID, which fixes where
            ' the row box ends.
            Count = Test.Contents(IndexOfQuestionnaireContent(QC.ID, Test)).AnswersOrder(R - 1).Count()
            If Aw = "_" Then

                ' Empty answer
                TL = New Point(CInt(T_NumberWidth * SquareCentre(R, 1, PageData).X - 25 - 5), CInt(T_NumberWidth * SquareCentre(R, 1, PageData).Y - 25 - 5))
                WZ = New Size(CInt(T_NumberWidth * SquareCentre(R, Count, PageData).X + 25 + 5 - TL.X + 1), CInt(T_NumberWidth * SquareCentre(R, Count, PageData).Y + 25 + 5 - TL.Y + 1))
                Colour = New MCvScalar(200, 0, 0)

            ElseIf Aw = "0" Then

                ' Invalid answer
                TL = New Point(CInt(T_NumberWidth * SquareCentre(R, 1, PageData).X - 25 - 5), CInt(T_NumberWidth * SquareCentre(R, 1, PageData).Y - 25 - 5))
                WZ = New Size(CInt(T_NumberWidth * SquareCentre(R, Count, PageData).X + 25 + 5 - TL.X + 1), CInt(T_NumberWidth * SquareCentre(R, Count, PageData).Y + 25 + 5 - TL.Y + 1))
                Colour = New MCvScalar(0, 0, 255)

            Else

                ' Compute answer position
                TL = New Point(CInt(T_NumberWidth * SquareCentre(R, AscW(Aw) - 64, PageData).X - 25 - 5), CInt(T_NumberWidth * SquareCentre(R, AscW(Aw) - 64, PageData).Y - 25 - 5))
                WZ = New Size(CInt(T_NumberWidth * SquareCentre(R, AscW(Aw) - 64, PageData).X + 25 + 5 - TL.X + 1), CInt(T_NumberWidth * SquareCentre(R, AscW(Aw) - 64, PageData).Y + 25 + 5 - TL.Y + 1))

                If Aw = Mid(QC.RightAnswers, R, 1) Then
                    Colour = New MCvScalar(0, 255, 0)
                Else
                    Colour = New MCvScalar(0, 0, 255)
                End If

            End If

            ' Draw answer rectangle
            ' Flipped to a top origin, the box starts at the flip of its last row and keeps its
            ' positive height, so it stays on the same rows (a negative height is an empty rectangle).
            TL.Y = Below.Height - TL.Y - WZ.Height
            CvInvoke.Rectangle(Below, New Rectangle(TL, WZ), Colour, 11, LineType.AntiAlias)

        Next R

        Return Below

    End Function

    ''' <summary>
    ''' Maps the four corners, ordered top-left, top-right, bottom-left, bottom-right, to the
    ''' corners of an 1846×2716 image (the text block at 10 px/mm) by a perspective warp; areas
    ''' falling outside the source take the constant border value.
    ''' </summary>
    Private Function Rectify(ByRef R As Image(Of Gray, Byte), ByRef G() As PointF) As Image(Of Gray, Byte)

        Dim DstC(3) As PointF
        Dim wM As Mat
        Dim Rectified As New Image(Of Gray, Byte)(1846, 2716)

        ' Prepare target corners
        DstC(0) = New PointF(0, 0)
        DstC(1) = New PointF(Rectified.Width - 1, 0)
        DstC(2) = New PointF(0, Rectified.Height - 1)
        DstC(3) = New PointF(Rectified.Width - 1, Rectified.Height - 1)

        wM = CvInvoke.GetPerspectiveTransform(G, DstC)
        CvInvoke.WarpPerspective(R, Rectified, wM, Rectified.Size, Inter.Area, Warp.Default, BorderType.Constant, Nothing)

        Return Rectified

    End Function

    ''' <summary>
    ''' The four start points sit at ±25 px around C, which are the expected corners of a 50 px
    ''' answer square, in order top-left, top-right, bottom-left, bottom-right; CornerSubPix moves
    ''' each to the nearest true corner.
    ''' </summary>
    Private Function RefineSquareCorners(C As Point, ByRef Grey As Image(Of Gray, Byte)) As Point

        Const Sz As Integer = 25

        Dim CornerX As Integer
        Dim CornerY As Integer
        Dim K As Integer = 0
        Dim Criteria As MCvTermCriteria = New MCvTermCriteria(42, 0.001)
        Dim Size As Size = New Size(T_QuestionnaireIDBits, T_QuestionnaireIDBits)

        Dim Corners As New Matrix(Of Single)(4, 2)

        For CornerY = C.Y - Sz To C.Y + Sz Step 2 * Sz
            For CornerX = C.X - Sz To C.X + Sz Step 2 * Sz
                Corners(K, 0) = CornerX
                Corners(K, 1) = CornerY
                K += 1
            Next CornerX
        Next CornerY

        CvInvoke.CornerSubPix(Grey, Corners, Size, New Size(-1, -1), Criteria)

        Return New Point(CInt((Corners(0, 0) + Corners(1, 0) + Corners(2, 0) + Corners(3, 0)) / 4), CInt((Corners(0, 1) + Corners(1, 1) + Corners(2, 1) + Corners(3, 1)) / 4))

    End Function

    ''' <summary>
    ''' Only shrinks: a long side above about 3508 px (297 mm at 300 ppi) is scaled down, for
    ''' example 7016 px by 0.5; smaller images are left as they are.
    ''' </summary>
    Public Sub ResizeTo300PPIMax(ByRef Img As Image(Of Gray, Byte))

        Const K As Double = T_TotalHeight / 25.4 * 300
        Dim L As Integer = Max(Img.Width, Img.Height)

        If L > K Then
            Img = Img.Resize(K / L, Inter.Area)
        End If

    End Sub

    ''' <summary>
    ''' Returns the centre of a square in millimetres from the bottom-left of the text block. The
    ''' block of columns is centred across the width and the block of rows across the height.
    ''' Example with one column of 20 questions and 4 answers: ColumnWidth = 37.5, so question 1,
    ''' answer 1 lies at X = (184.6-37.5)/2 + 10 + 2.5 - 1.3 = 84.75 and Y = 271.6 -
    ''' (271.6-240.56)/2 - 6.014 - 1.95 ≈ 248.12, which EmguFromLaTeX turns into pixel (848, 235).
    ''' </summary>
    Public Function SquareCentre(QuestionNumber As Integer, Answer As Integer, ByRef PageData As LaTeXdata) As System.Windows.Point

        ' Return the centre of the given square in the comprehensive page

        Dim Col As Integer = 1 + (QuestionNumber - 1) \ PageData.QuestionsPerColumn
        Dim RealX, RealY As Double
        ' R is the row within the column, counted from the top, so rows descend in millimetres.
        Dim R As Integer = (QuestionNumber - 1) Mod PageData.QuestionsPerColumn

        RealX = (T_TextWidth - (PageData.Columns - 1) * PageData.DeltaColumns - PageData.ColumnWidth) / 2 + (Col - 1) * PageData.DeltaColumns + T_NumberWidth + T_SquareSide / 2 + (Answer - 1) * T_DeltaAnswers + T_HOffset
        RealY = T_TextHeight - (T_TextHeight - PageData.TotalLines * T_DeltaQuestions) / 2 - T_DeltaQuestions / 2 - R * T_DeltaQuestions + T_VOffset

        Return New System.Windows.Point(RealX, RealY)

    End Function

    Private Sub StretchHistogram(ByRef Grey As Image(Of Gray, Byte))

        Dim MinV As Double, MaxV As Double
        Dim i As Integer
        Dim SH As New Matrix(Of Byte)(256, 1)
        Dim MinLoc As New Point
        Dim MaxLoc As New Point

        ' Only the extreme values are used; their locations are ignored.
        CvInvoke.MinMaxLoc(Grey, MinV, MaxV, MinLoc, MaxLoc)

        For i = 0 To 255
            ' This is a linear stretch: the darkest value maps to 0 and the brightest to 255. A
            ' uniform frame (no range) maps to 0.
            SH(i, 0) = Max(0.0, Min((i - MinV) * 255.0 / Max(MaxV - MinV, 1.0), 255.0))
        Next

        CvInvoke.Lut(Grey, SH, Grey)

    End Sub

#End Region

End Module
