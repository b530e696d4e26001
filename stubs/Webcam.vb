' Stand-in for the WebcamControl library's Webcam control (live camera view, snapshots and
' recording), which no registry here serves and which stands for a camera. There is no camera
' here: a snapshot is a blank image, and recording records nothing, as there is no encoder.
Namespace WebcamControl

    Public Enum VideoFormat
        wmv
    End Enum

    Public Class Webcam
        Inherits System.Windows.Controls.Control

        ' The names of the chosen capture devices.
        Public Shared ReadOnly VideoDeviceProperty As System.Windows.DependencyProperty =
            System.Windows.DependencyProperty.Register("VideoDevice", GetType(String), GetType(Webcam))
        Public Shared ReadOnly AudioDeviceProperty As System.Windows.DependencyProperty =
            System.Windows.DependencyProperty.Register("AudioDevice", GetType(String), GetType(Webcam))

        Public Property FrameRate As Integer
        Public Property FrameSize As System.Drawing.Size
        Public Property ImageDirectory As String
        Public Property PictureFormat As System.Drawing.Imaging.ImageFormat
        Public Property VideoDirectory As String
        Public Property VidFormat As VideoFormat

        Public Sub StartCapture()
            If (String.IsNullOrEmpty(CStr(GetValue(VideoDeviceProperty)))) Then
                Throw New System.InvalidOperationException("No video device is selected.")
            End If
        End Sub

        Public Sub StopCapture()
        End Sub

        ' Saves one blank image of FrameSize into ImageDirectory under a new time-stamped name.
        Public Sub TakeSnapshot()
            Dim fileName As String = System.DateTime.Now.ToString("yyyyMMddHHmmssfff") + "." + PictureFormat.ToString().ToLower()
            Using snapshot As New System.Drawing.Bitmap(FrameSize.Width, FrameSize.Height)
                snapshot.Save(System.IO.Path.Combine(ImageDirectory, fileName), PictureFormat)
            End Using
        End Sub

        ' Recording records nothing: there is no encoder here.
        Public Sub StartRecording()
        End Sub

        Public Sub StopRecording()
        End Sub

    End Class

End Namespace
