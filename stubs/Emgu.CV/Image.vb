' Stand-in for Emgu CV 4.1.1, written for this project from the way its code calls Emgu: the
' image work is handed to OpenCvSharp. This file holds Image(Of TColor, TDepth).

Namespace Emgu.CV

    ''' <summary>
    ''' The pixels live in the managed array that Data returns (Byte rows padded to 4 bytes, as in
    ''' Emgu), so writes to Data change the image. OpenCV sees the array only while an operation
    ''' runs. While a ROI is set, the size and every operation are narrowed to it.
    ''' </summary>
    Public Class Image(Of TColor As {Structure, IColor}, TDepth As New)
        Implements IInputOutputArray, IDisposable, ICvLockable

        Private Shared ReadOnly Channels As Integer = New TColor().Dimension
        Private _array As TDepth(,,)
        Private _rows, _cols As Integer
        Private _roi As Rectangle?

        Public Sub New(width As Integer, height As Integer)
            Alloc(width, height)
        End Sub

        Public Sub New(width As Integer, height As Integer, value As TColor)
            Alloc(width, height)
            Dim s As MCvScalar = value.MCvScalar
            Dim v As Double() = {s.V0, s.V1, s.V2, s.V3}
            Dim px(Channels - 1) As TDepth
            For c = 0 To Channels - 1
                px(c) = CType(System.Convert.ChangeType(v(c), GetType(TDepth)), TDepth)
            Next
            For y = 0 To height - 1
                For x = 0 To width - 1
                    For c = 0 To Channels - 1
                        _array(y, x, c) = px(c)
                    Next
                Next
            Next
        End Sub

        Public Sub New(fileName As String)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("File not found.", fileName)
            Using m As OCV.Mat = OCV.Cv2.ImDecode(File.ReadAllBytes(fileName), OCV.ImreadModes.AnyColor Or OCV.ImreadModes.AnyDepth)
                If m.Empty() Then Throw New NullReferenceException("Unable to load image from file """ & fileName & """.")
                Alloc(m.Cols, m.Rows)
                Using l = Lock()
                    CvLock.ConvertMat(m, l.Mat)
                    l.Check()
                End Using
            End Using
        End Sub

        Private Sub Alloc(width As Integer, height As Integer)
            Dim padded As Integer = width
            If GetType(TDepth) Is GetType(Byte) AndAlso (Channels And 3) <> 0 AndAlso (width And 3) <> 0 Then padded = (width And Not 3) + 4
            _rows = height
            _cols = width
            _array = New TDepth(height - 1, padded - 1, Channels - 1) {}
        End Sub

        Friend Function Lock() As CvLock Implements ICvLockable.Lock
            Return New CvLock(_array, _rows, _cols, CvLock.MatType(GetType(TDepth), Channels), CLng(_array.GetLength(1)) * Channels * Marshal.SizeOf(GetType(TDepth)), _roi)
        End Function

        Public ReadOnly Property Data As TDepth(,,)
            Get
                Return _array
            End Get
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return If(_roi.HasValue, _roi.Value.Width, _cols)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return If(_roi.HasValue, _roi.Value.Height, _rows)
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                Return New System.Drawing.Size(Width, Height)
            End Get
        End Property

        ''' <summary>
        ''' Nothing (an empty rectangle) removes the ROI. Any other value is taken relative to the whole
        ''' image and clipped to it; one that lies wholly outside throws.
        ''' </summary>
        Public Property ROI As Rectangle
            Get
                Return If(_roi, New Rectangle(0, 0, _cols, _rows))
            End Get
            Set(value As Rectangle)
                If value.Equals(Rectangle.Empty) Then _roi = Nothing : Return
                If value.Width < 0 OrElse value.Height < 0 OrElse value.X >= _cols OrElse value.Y >= _rows OrElse
                   (value.Width > 0 AndAlso value.Right < 1) OrElse (value.Height > 0 AndAlso value.Bottom < 1) Then
                    Throw New ArgumentOutOfRangeException(NameOf(ROI))
                End If
                _roi = Rectangle.Intersect(value, New Rectangle(0, 0, _cols, _rows))
            End Set
        End Property

        ''' <summary>A new image of this one's (ROI) size, filled by op(this, result).</summary>
        Private Function Unary(op As Action(Of OCV.Mat, OCV.Mat)) As Image(Of TColor, TDepth)
            Dim r As New Image(Of TColor, TDepth)(Width, Height)
            CvLock.Run(Me, r, op)
            Return r
        End Function

        Private Function Binary(other As Image(Of TColor, TDepth), op As Action(Of OCV.Mat, OCV.Mat, OCV.Mat)) As Image(Of TColor, TDepth)
            Dim r As New Image(Of TColor, TDepth)(Width, Height)
            Using a = Lock(), b = other.Lock(), d = r.Lock()
                op(a.Mat, b.Mat, d.Mat)
                d.Check()
            End Using
            Return r
        End Function

        ''' <summary>A standalone copy of the ROI.</summary>
        Public Function Copy() As Image(Of TColor, TDepth)
            Return Unary(Sub(s, d) s.CopyTo(d))
        End Function

        ''' <summary>A copy of the whole image that keeps the ROI.</summary>
        Public Function Clone() As Image(Of TColor, TDepth)
            Dim r As New Image(Of TColor, TDepth)(_cols, _rows)
            Array.Copy(_array, r._array, _array.Length)
            r._roi = _roi
            Return r
        End Function

        Public Function [Not]() As Image(Of TColor, TDepth)
            Return Unary(Sub(s, d) OCV.Cv2.BitwiseNot(s, d))
        End Function

        Public Function ThresholdBinary(threshold As TColor, maxValue As TColor) As Image(Of TColor, TDepth)
            Return Unary(Sub(s, d) OCV.Cv2.Threshold(s, d, threshold.MCvScalar.V0, maxValue.MCvScalar.V0, OCV.ThresholdTypes.Binary))
        End Function

        ''' <summary>The new size is truncated, as in Emgu: (Int(Width × scale), Int(Height × scale)).</summary>
        Public Function Resize(scale As Double, interpolationType As Inter) As Image(Of TColor, TDepth)
            Dim r As New Image(Of TColor, TDepth)(CInt(Fix(Width * scale)), CInt(Fix(Height * scale)))
            CvLock.Run(Me, r, Sub(s, d) OCV.Cv2.Resize(s, d, d.Size(), 0, 0, CType(interpolationType, OCV.InterpolationFlags)))
            Return r
        End Function

        Public Function Convert(Of TOtherColor As {Structure, IColor}, TOtherDepth As New)() As Image(Of TOtherColor, TOtherDepth)
            Dim r As New Image(Of TOtherColor, TOtherDepth)(Width, Height)
            CvLock.Run(Me, r, AddressOf CvLock.ConvertMat)
            Return r
        End Function

        ''' <summary>Copies the ROI into the destination's ROI; the sizes must agree.</summary>
        Public Sub CopyTo(dest As Image(Of TColor, TDepth))
            If dest.Size <> Size Then Throw New ArgumentException("The sizes of the images differ.")
            CvLock.Run(Me, dest, Sub(s, d) s.CopyTo(d))
        End Sub

        Public Sub SetValue(color As TColor)
            Using l = Lock()
                l.Mat.SetTo(color.MCvScalar.ToScalar())
            End Using
        End Sub

        Public Function GetAverage() As TColor
            Dim r As New TColor
            Using l = Lock()
                Dim m As OCV.Scalar = OCV.Cv2.Mean(l.Mat)
                r.MCvScalar = New MCvScalar(m.Val0, m.Val1, m.Val2, m.Val3)
            End Using
            Return r
        End Function

        ''' <summary>In place, through a table built with C#'s (byte) cast: truncated, and 0 for NaN or infinity.</summary>
        Public Sub _GammaCorrect(gamma As Double)
            Dim table(255) As Byte
            For i = 0 To 255
                Dim v As Double = Math.Pow(i / 255.0, gamma) * 255.0
                If Not Double.IsNaN(v) AndAlso Math.Abs(v) < Integer.MaxValue Then table(i) = CByte(CLng(Fix(v)) And 255)
            Next
            Using l = Lock()
                OCV.Cv2.LUT(l.Mat, table, l.Mat)
            End Using
        End Sub

        ''' <summary>The format follows the extension; the file is written by managed code.</summary>
        Public Sub Save(fileName As String)
            Dim bytes As Byte() = Nothing
            Using l = Lock()
                If Not OCV.Cv2.ImEncode(Path.GetExtension(fileName), l.Mat, bytes) Then Throw New IOException("Unable to save image to file """ & fileName & """.")
            End Using
            File.WriteAllBytes(fileName, bytes)
        End Sub

        ''' <summary>An independent bitmap of the ROI: 8 bpp with a grey palette, or 24 bpp for Bgr.</summary>
        Public Function ToBitmap() As Bitmap
            Dim bmp As New Bitmap(Width, Height, If(Channels = 1, Imaging.PixelFormat.Format8bppIndexed, Imaging.PixelFormat.Format24bppRgb))
            If Channels = 1 Then
                Dim pal As Imaging.ColorPalette = bmp.Palette
                For i = 0 To 255
                    pal.Entries(i) = Color.FromArgb(i, i, i)
                Next
                bmp.Palette = pal
            End If
            Dim bd As Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, Width, Height), Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat)
            Dim r As Rectangle = ROI
            Dim row(Width * Channels - 1) As Byte
            For y = 0 To Height - 1
                Buffer.BlockCopy(_array, ((r.Y + y) * _array.GetLength(1) + r.X) * Channels, row, 0, row.Length)
                Marshal.Copy(row, 0, IntPtr.Add(bd.Scan0, y * bd.Stride), row.Length)
            Next
            bmp.UnlockBits(bd)
            Return bmp
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>Saturating sum.</summary>
        Public Shared Operator +(a As Image(Of TColor, TDepth), b As Image(Of TColor, TDepth)) As Image(Of TColor, TDepth)
            Return a.Binary(b, Sub(x, y, d) OCV.Cv2.Add(x, y, d))
        End Operator

        ''' <summary>Saturating difference.</summary>
        Public Shared Operator -(a As Image(Of TColor, TDepth), b As Image(Of TColor, TDepth)) As Image(Of TColor, TDepth)
            Return a.Binary(b, Sub(x, y, d) OCV.Cv2.Subtract(x, y, d))
        End Operator

        ''' <summary>Each pixel times 1/scale, rounded half to even.</summary>
        Public Shared Operator /(a As Image(Of TColor, TDepth), scale As Double) As Image(Of TColor, TDepth)
            Return a.Unary(Sub(s, d) s.ConvertTo(d, d.Type(), 1.0 / scale))
        End Operator

    End Class

End Namespace
