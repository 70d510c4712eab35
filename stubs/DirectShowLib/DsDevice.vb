' Stand-in for DirectShowLib written for this project. It lists the video capture devices that
' Linux's V4L2 shows (/sys/class/video4linux/video0, video1, ...), so that a device's place in the
' list is the index OpenCV opens; elsewhere, and for other categories, the list is empty.

Namespace DirectShowLib

    Public NotInheritable Class FilterCategory
        Public Shared ReadOnly VideoInputDevice As New Guid("860BB310-5D01-11d0-BD3B-00A0C911CE86")
    End Class

    Public Class DsDevice

        Public ReadOnly Property Name As String

        Private Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Function GetDevicesOfCat(filterCategory As Guid) As DsDevice()
            Dim devices As New List(Of DsDevice)
            If filterCategory = DirectShowLib.FilterCategory.VideoInputDevice Then
                Do While File.Exists($"/sys/class/video4linux/video{devices.Count}/name")
                    devices.Add(New DsDevice(File.ReadAllText($"/sys/class/video4linux/video{devices.Count}/name").Trim()))
                Loop
            End If
            Return devices.ToArray()
        End Function

    End Class

End Namespace
