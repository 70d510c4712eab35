' Stand-in for Emgu CV 4.1.1, written for this project from the way its code calls Emgu: the
' image work is handed to OpenCvSharp. This file holds Matrix(Of TDepth), Mat and VideoCapture.

Namespace Emgu.CV

    ''' <summary>
    ''' A single-channel matrix kept in a managed array; creating one needs no native code.
    ''' </summary>
    Public Class Matrix(Of TDepth As New)
        Implements IInputOutputArray, ICvLockable

        Private ReadOnly _array As TDepth(,)

        Public Sub New(rows As Integer, cols As Integer)
            _array = New TDepth(rows - 1, cols - 1) {}
        End Sub

        Default Public Property Item(row As Integer, col As Integer) As TDepth
            Get
                Return _array(row, col)
            End Get
            Set(value As TDepth)
                _array(row, col) = value
            End Set
        End Property

        Friend ReadOnly Property Rows As Integer
            Get
                Return _array.GetLength(0)
            End Get
        End Property

        Friend Function Lock() As CvLock Implements ICvLockable.Lock
            Return New CvLock(_array, _array.GetLength(0), _array.GetLength(1), CvLock.MatType(GetType(TDepth), 1), CLng(_array.GetLength(1)) * Marshal.SizeOf(GetType(TDepth)), Nothing)
        End Function

    End Class

    ''' <summary>
    ''' Wraps a Mat made by OpenCvSharp (a camera frame or a transform matrix).
    ''' </summary>
    Public Class Mat
        Implements IInputArray, IDisposable, ICvLockable

        Private ReadOnly _m As OCV.Mat

        Friend Sub New(m As OCV.Mat)
            _m = m
        End Sub

        ''' <summary>A new image holding a copy, converted to TColor.</summary>
        Public Function ToImage(Of TColor As {Structure, IColor}, TDepth As New)(Optional tryShareData As Boolean = False) As Image(Of TColor, TDepth)
            Dim r As New Image(Of TColor, TDepth)(_m.Cols, _m.Rows)
            CvLock.Run(Me, r, AddressOf CvLock.ConvertMat)
            Return r
        End Function

        Friend Function Lock() As CvLock Implements ICvLockable.Lock
            Return New CvLock(_m)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _m.Dispose()
        End Sub

    End Class

    Public Class VideoCapture
        Implements IDisposable

        Public Enum API
            Any = 0
        End Enum

        Private ReadOnly _capture As OCV.VideoCapture
        Private _disposed As Boolean

        ''' <summary>A missing camera does not throw; it just gives no frames.</summary>
        Public Sub New(camIndex As Integer, captureApi As API)
            _capture = New OCV.VideoCapture(camIndex, CType(captureApi, OCV.VideoCaptureAPIs))
        End Sub

        Public Function SetCaptureProperty([property] As CapProp, value As Double) As Boolean
            Return Not _disposed AndAlso _capture.Set(CType([property], OCV.VideoCaptureProperties), value)
        End Function

        ''' <summary>The next frame, or Nothing when there is none (also after Dispose).</summary>
        Public Function QueryFrame() As Mat
            If _disposed OrElse Not _capture.Grab() Then Return Nothing
            Dim m As New OCV.Mat
            _capture.Retrieve(m)
            Return New Mat(m)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _capture.Dispose()
        End Sub

    End Class

End Namespace
