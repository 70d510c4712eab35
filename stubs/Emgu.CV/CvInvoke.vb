' Stand-in for Emgu CV 4.1.1, written for this project from the way its code calls Emgu: the
' image work is handed to OpenCvSharp. This file holds the CvInvoke functions the project calls.

Namespace Emgu.CV

    ''' <summary>
    ''' Each function works on the images' ROI, as Emgu does.
    ''' </summary>
    Public NotInheritable Class CvInvoke

        Private Sub New()
        End Sub

        Private Shared Function Lk(a As Object) As CvLock
            Return DirectCast(a, ICvLockable).Lock()
        End Function

        Private Shared Function ToP(p As Point) As OCV.Point
            Return New OCV.Point(p.X, p.Y)
        End Function

        Private Shared Function ToSz(s As Size) As OCV.Size
            Return New OCV.Size(s.Width, s.Height)
        End Function

        ''' <summary>Refines, in place, the points held as the rows (x, y) of a Matrix(Of Single).</summary>
        Public Shared Sub CornerSubPix(image As IInputArray, corners As IInputOutputArray, win As Size, zeroZone As Size, criteria As MCvTermCriteria)
            ' Only a Matrix(Of Single) whose rows are (x, y) is accepted here, and any other
            ' corners array throws an InvalidCastException. Emgu takes any point array, such as a
            ' VectorOfPointF.
            Dim c = DirectCast(corners, Matrix(Of Single))
            Dim pts(c.Rows - 1) As OCV.Point2f
            For i = 0 To pts.Length - 1
                pts(i) = New OCV.Point2f(c(i, 0), c(i, 1))
            Next
            Using l = Lk(image)
                pts = OCV.Cv2.CornerSubPix(l.Mat, pts, ToSz(win), ToSz(zeroZone), New OCV.TermCriteria(OCV.CriteriaTypes.MaxIter Or OCV.CriteriaTypes.Eps, criteria.MaxIter, criteria.Epsilon))
            End Using
            For i = 0 To pts.Length - 1
                c(i, 0) = pts(i).X
                c(i, 1) = pts(i).Y
            Next
        End Sub

        ''' <summary>Does nothing where there is no display.</summary>
        Public Shared Sub DestroyAllWindows()
            Try
                OCV.Cv2.DestroyAllWindows()
            Catch
            End Try
        End Sub

        Public Shared Sub GaussianBlur(src As IInputArray, dst As IOutputArray, ksize As Size, sigmaX As Double)
            CvLock.Run(src, dst, Sub(a, b) OCV.Cv2.GaussianBlur(a, b, ToSz(ksize), sigmaX))
        End Sub

        Public Shared Function GetPerspectiveTransform(src As PointF(), dest As PointF()) As Mat
            Return New Mat(OCV.Cv2.GetPerspectiveTransform(src.Select(Function(p) New OCV.Point2f(p.X, p.Y)), dest.Select(Function(p) New OCV.Point2f(p.X, p.Y))))
        End Function

        Public Shared Function GetTextSize(text As String, face As FontFace, fontScale As Double, thickness As Integer, ByRef baseLine As Integer) As Size
            Dim s As OCV.Size = OCV.Cv2.GetTextSize(text, CType(face, OCV.HersheyFonts), fontScale, thickness, baseLine)
            Return New Size(s.Width, s.Height)
        End Function

        ''' <summary>Replaces the lines in a VectorOfPointF with (rho, theta) pairs.</summary>
        Public Shared Sub HoughLines(image As IInputArray, lines As IOutputArray, rho As Double, theta As Double, threshold As Integer)
            Dim found As OCV.LineSegmentPolar()
            Using l = Lk(image)
                found = OCV.Cv2.HoughLines(l.Mat, rho, theta, threshold)
            End Using
            ' Only a VectorOfPointF can receive the lines here, and other output arrays throw an
            ' InvalidCastException. Emgu accepts any output array.
            Dim v = DirectCast(lines, VectorOfPointF)
            v.Items.Clear()
            v.Items.AddRange(found.Select(Function(f) New PointF(f.Rho, f.Theta)))
        End Sub

        ''' <summary>Does nothing where there is no display.</summary>
        Public Shared Sub Imshow(name As String, image As IInputArray)
            Try
                Using l = Lk(image)
                    OCV.Cv2.ImShow(name, l.Mat)
                End Using
                ' Emgu's Imshow does not call WaitKey. This stub adds a 1 ms WaitKey after each
                ' frame, which lets OpenCV handle the window's events.
                OCV.Cv2.WaitKey(1)
            Catch
            End Try
        End Sub

        Public Shared Sub Line(img As IInputOutputArray, pt1 As Point, pt2 As Point, color As MCvScalar, thickness As Integer)
            Using l = Lk(img)
                OCV.Cv2.Line(l.Mat, ToP(pt1), ToP(pt2), color.ToScalar(), thickness)
            End Using
        End Sub

        Public Shared Sub LUT(src As IInputArray, table As IInputArray, dst As IOutputArray)
            Using t = Lk(table)
                CvLock.Run(src, dst, Sub(a, b) OCV.Cv2.LUT(a, t.Mat, b))
            End Using
        End Sub

        Public Shared Sub MinMaxLoc(arr As IInputArray, ByRef minVal As Double, ByRef maxVal As Double, ByRef minLoc As Point, ByRef maxLoc As Point)
            Dim lo, hi As OCV.Point
            Using l = Lk(arr)
                OCV.Cv2.MinMaxLoc(l.Mat, minVal, maxVal, lo, hi)
            End Using
            minLoc = New Point(lo.X, lo.Y)
            maxLoc = New Point(hi.X, hi.Y)
        End Sub

        Public Shared Sub PutText(img As IInputOutputArray, text As String, org As Point, face As FontFace, fontScale As Double, color As MCvScalar, thickness As Integer, type As LineType, bottomLeftOrigin As Boolean)
            Using l = Lk(img)
                OCV.Cv2.PutText(l.Mat, text, ToP(org), CType(face, OCV.HersheyFonts), fontScale, color.ToScalar(), thickness, CType(type, OCV.LineTypes), bottomLeftOrigin)
            End Using
        End Sub

        Public Shared Sub Randu(arr As IInputOutputArray, low As MCvScalar, high As MCvScalar)
            Using l = Lk(arr)
                OCV.Cv2.Randu(l.Mat, low.ToScalar(), high.ToScalar())
            End Using
        End Sub

        ''' <summary>
        ''' As in Emgu, the rectangle is drawn through OpenCV's Rect form: it covers x to x + width - 1
        ''' and y to y + height - 1, and one with no width or height (or a negative one) is not drawn.
        ''' </summary>
        Public Shared Sub Rectangle(img As IInputOutputArray, rect As System.Drawing.Rectangle, color As MCvScalar, thickness As Integer, Optional type As LineType = LineType.EightConnected)
            Using l = Lk(img)
                OCV.Cv2.Rectangle(l.Mat, New OCV.Rect(rect.X, rect.Y, rect.Width, rect.Height), color.ToScalar(), thickness, CType(type, OCV.LineTypes))
            End Using
        End Sub

        Public Shared Sub Rotate(src As IInputArray, dst As IOutputArray, rotateCode As RotateFlags)
            CvLock.Run(src, dst, Sub(a, b) OCV.Cv2.Rotate(a, b, CType(rotateCode, OCV.RotateFlags)))
        End Sub

        Public Shared Sub WarpPerspective(src As IInputArray, dst As IOutputArray, mapMatrix As IInputArray, dsize As Size, interpolationType As Inter, warpType As Warp, borderMode As BorderType, borderValue As MCvScalar)
            Using m = Lk(mapMatrix)
                CvLock.Run(src, dst, Sub(a, b) OCV.Cv2.WarpPerspective(a, b, m.Mat, ToSz(dsize), CType(CInt(interpolationType) Or CInt(warpType), OCV.InterpolationFlags), CType(borderMode, OCV.BorderTypes), borderValue.ToScalar()))
            End Using
        End Sub

    End Class

End Namespace
