' Stand-in for Emgu CV 4.1.1, written for this project from the way its code calls Emgu: the
' image work is handed to OpenCvSharp. This file holds the small types: colours, enums, the
' array interfaces and the pinning helper that lends a managed array to OpenCV for one call.

Namespace Emgu.CV

    Public Interface IColor
        Property MCvScalar As [Structure].MCvScalar
        ReadOnly Property Dimension As Integer
    End Interface

    Public Interface IInputArray
    End Interface

    Public Interface IOutputArray
        Inherits IInputArray
    End Interface

    Public Interface IInputOutputArray
        Inherits IOutputArray
    End Interface

    ''' <summary>
    ''' Anything that can be shown to OpenCV as a Mat for the length of one call.
    ''' </summary>
    Friend Interface ICvLockable
        Function Lock() As CvLock
    End Interface

    ''' <summary>
    ''' Pins a managed array and wraps it (or its ROI) in an OpenCvSharp Mat header until disposed.
    ''' Check throws when OpenCV gave the Mat new memory, which would lose the result.
    ''' </summary>
    Friend NotInheritable Class CvLock
        Implements IDisposable

        Friend ReadOnly Mat As OCV.Mat
        Private ReadOnly _full As OCV.Mat
        Private ReadOnly _handle As GCHandle
        Private ReadOnly _data As IntPtr

        Friend Sub New(arr As Array, rows As Integer, cols As Integer, type As OCV.MatType, stepBytes As Long, roi As Rectangle?)
            _handle = GCHandle.Alloc(arr, GCHandleType.Pinned)
            _full = OCV.Mat.FromPixelData(rows, cols, type, _handle.AddrOfPinnedObject(), stepBytes)
            Mat = If(roi.HasValue, _full.SubMat(New OCV.Rect(roi.Value.X, roi.Value.Y, roi.Value.Width, roi.Value.Height)), _full)
            _data = Mat.Data
        End Sub

        ''' <summary>Lends a Mat that someone else owns.</summary>
        Friend Sub New(m As OCV.Mat)
            Mat = m
            _data = m.Data
        End Sub

        Friend Sub Check()
            If Mat.Data <> _data Then Throw New InvalidOperationException("The output array has the wrong size or type.")
        End Sub

        ''' <summary>op(source, destination), with one lock when both are the same object (in place).</summary>
        Friend Shared Sub Run(src As Object, dst As Object, op As Action(Of OCV.Mat, OCV.Mat))
            Using s = DirectCast(src, ICvLockable).Lock()
                If src Is dst Then
                    op(s.Mat, s.Mat)
                    s.Check()
                    Return
                End If
                Using d = DirectCast(dst, ICvLockable).Lock()
                    op(s.Mat, d.Mat)
                    d.Check()
                End Using
            End Using
        End Sub

        ''' <summary>Copies s into d, converting grey, BGR and BGRA as the channel counts ask.</summary>
        Friend Shared Sub ConvertMat(s As OCV.Mat, d As OCV.Mat)
            Select Case s.Channels() * 10 + d.Channels()
                Case 13
                    OCV.Cv2.CvtColor(s, d, OCV.ColorConversionCodes.GRAY2BGR)
                Case 31
                    OCV.Cv2.CvtColor(s, d, OCV.ColorConversionCodes.BGR2GRAY)
                Case 41
                    OCV.Cv2.CvtColor(s, d, OCV.ColorConversionCodes.BGRA2GRAY)
                Case 43
                    OCV.Cv2.CvtColor(s, d, OCV.ColorConversionCodes.BGRA2BGR)
                Case Else
                    s.ConvertTo(d, d.Type())
            End Select
        End Sub

        Friend Shared Function MatType(t As Type, channels As Integer) As OCV.MatType
            Dim depth As Integer
            If t Is GetType(Byte) Then
                depth = OCV.MatType.CV_8U
            ElseIf t Is GetType(Single) Then
                depth = OCV.MatType.CV_32F
            ElseIf t Is GetType(Double) Then
                depth = OCV.MatType.CV_64F
            Else
                Throw New NotSupportedException(t.Name)
            End If
            Return OCV.MatType.MakeType(depth, channels)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _full Is Nothing Then Return
            If Mat IsNot _full Then Mat.Dispose()
            _full.Dispose()
            _handle.Free()
        End Sub

    End Class

End Namespace

Namespace Emgu.CV.Structure

    Public Structure MCvScalar
        Public V0, V1, V2, V3 As Double

        Public Sub New(v0 As Double, Optional v1 As Double = 0, Optional v2 As Double = 0, Optional v3 As Double = 0)
            Me.V0 = v0 : Me.V1 = v1 : Me.V2 = v2 : Me.V3 = v3
        End Sub

        Friend Function ToScalar() As OCV.Scalar
            Return New OCV.Scalar(V0, V1, V2, V3)
        End Function
    End Structure

    Public Structure Gray
        Implements IColor

        Public Sub New(intensity As Double)
            Me.Intensity = intensity
        End Sub

        Public Property Intensity As Double

        Public Property MCvScalar As MCvScalar Implements IColor.MCvScalar
            Get
                Return New MCvScalar(Intensity)
            End Get
            Set(value As MCvScalar)
                Intensity = value.V0
            End Set
        End Property

        Public ReadOnly Property Dimension As Integer Implements IColor.Dimension
            Get
                Return 1
            End Get
        End Property
    End Structure

    Public Structure Bgr
        Implements IColor

        Private _s As MCvScalar

        Public Sub New(blue As Double, green As Double, red As Double)
            _s = New MCvScalar(blue, green, red)
        End Sub

        Public Property MCvScalar As MCvScalar Implements IColor.MCvScalar
            Get
                Return _s
            End Get
            Set(value As MCvScalar)
                _s = value
            End Set
        End Property

        Public ReadOnly Property Dimension As Integer Implements IColor.Dimension
            Get
                Return 3
            End Get
        End Property
    End Structure

    Public Structure MCvTermCriteria
        Public MaxIter As Integer
        Public Epsilon As Double

        Public Sub New(maxIteration As Integer, eps As Double)
            MaxIter = maxIteration : Epsilon = eps
        End Sub
    End Structure

End Namespace

Namespace Emgu.CV.CvEnum

    Public Enum FontFace
        HersheyPlain = 1
    End Enum

    Public Enum LineType
        EightConnected = 8
        AntiAlias = 16
    End Enum

    Public Enum Inter
        Area = 3
    End Enum

    Public Enum RotateFlags
        Rotate90Clockwise = 0
        Rotate180 = 1
        Rotate90CounterClockwise = 2
    End Enum

    Public Enum Warp
        [Default] = 0
    End Enum

    Public Enum BorderType
        Constant = 0
    End Enum

    Public Enum CapProp
        FrameWidth = 3
        FrameHeight = 4
    End Enum

End Namespace

Namespace Emgu.CV.Util

    ''' <summary>
    ''' Lines from HoughLines: X is rho and Y is theta, in OpenCV's order. Each call replaces them.
    ''' </summary>
    Public Class VectorOfPointF
        Implements IOutputArray

        Friend ReadOnly Items As New List(Of PointF)

        Public ReadOnly Property Size As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PointF
            Get
                Return Items(index)
            End Get
        End Property
    End Class

End Namespace
