' Drives the mouse cursor with a Leap Motion fingertip, previews a webcam to take a snapshot or
' record video, steps through overlay images listed in an XML file, and composites the chosen
' overlay onto the snapshot as a saved PNG. MainWindow_Loaded creates the folders, fills the
' device lists, binds the selected devices to myWebCam and hooks Update to every rendered frame.
' The buttons expect an order: Button1 starts capture, Button2 snapshots, nextButton and
' prevButton pick an overlay, and gouseiButton composites it. imageFileName, Index and ResultIndex
' are the state these handlers share.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Partial Class MainWindow

    Const MOUSEEVENTF_LEFTDOWN = &H2 'マウスの左ボタンを押す
    Const MOUSEEVENTF_LEFTUP = &H4 'マウスの左ボタンを離す

    ''' <summary>
    ''' leapController is polled once per rendered frame by Update, and touchIndicator styles the
    ''' single dot drawn at the fingertip.
    ''' </summary>
    Private leapController As New Leap.Controller
    Private touchIndicator As New System.Windows.Ink.DrawingAttributes
    Private touchPoint As System.Windows.Input.StylusPoint
    ''' <summary>
    ''' Stays True after a LEFTDOWN until its matching LEFTUP, so Update sends each event once per
    ''' change of touch rather than every frame.
    ''' </summary>
    Private leftButtonDown As Boolean

    Private xmldoc As System.Xml.Linq.XElement

    Private ImageList As New List(Of String)

    Private myImage As System.Windows.Controls.Image
    Private tx As Double
    Private ty As Double
    Private x As Integer
    Private y As Integer
    Private myIndex As Integer

    ''' <summary>
    ''' The normalized fingertip position is scaled by these fixed sizes, so the cursor covers a
    ''' 1920 by 1080 pixel area from the screen's top-left corner, whatever the window's real size.
    ''' </summary>
    Private windowWidth As Double = 1920
    Private windowHeight As Double = 1080
    Private no As Integer = 0

    Private ImagePath As String
    Private videoPath As String

    Private FingersCount As Integer
    ''' <summary>
    ''' Index is the next overlay nextButton will show; ResultIndex is the one on display, read by
    ''' prevButton_Click and gouseiButton_Click.
    ''' </summary>
    Private Index As Integer = 0
    Private ResultIndex As Integer

    ''' <summary>
    ''' Set by Button2_Click to the snapshot file name and read later by gouseiButton_Click.
    ''' </summary>
    Private imageFileName As String

    Private BiltImagePath As String

    Private Declare Function SetCursorPos Lib "user32" (ByVal x As Integer, ByVal y As Integer) As Boolean
    ''' <summary>
    ''' Called with zero dx and dy, so each press or release happens wherever SetCursorPos last put
    ''' the cursor.
    ''' </summary>
    Private Declare Function apimouse_event Lib "user32" Alias "mouse_event" (ByVal dwFlags As Integer, _
      ByVal dx As Integer, ByVal dy As Integer, _
      ByVal cButtons As Integer, ByVal dwExtraInfo As Integer) As Boolean

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Read from the working directory; the text of each 画像名 element becomes one file name
        ' under Images/, and document order sets the sequence that nextButton and prevButton walk.
        Me.xmldoc = System.Xml.Linq.XElement.Load("colorFrame.xml")
        For Each element As System.Xml.Linq.XElement In Me.xmldoc.Descendants("画像名")
            Me.ImageList.Add(element.Value)
        Next

        Me.ImagePath = "C:\LeapMotionImage"
        Me.BiltImagePath = "C:\LeapMotionBiltImage"

        If (Not System.IO.Directory.Exists(ImagePath)) Then
            System.IO.Directory.CreateDirectory(ImagePath)
        End If

        If (Not System.IO.Directory.Exists(BiltImagePath)) Then
            System.IO.Directory.CreateDirectory(BiltImagePath)
        End If

        'フレームレートの設定
        myWebCam.FrameRate = 30

        'フレームサイズの設定
        myWebCam.FrameSize = New System.Drawing.Size(640, 480)

        ' Snapshots land as PNG in ImagePath, the folder Button2_Click searches afterwards.
        myWebCam.ImageDirectory = ImagePath

        myWebCam.PictureFormat = System.Drawing.Imaging.ImageFormat.Png

        '利用可能なビデオデバイスの取得
        Dim videoDevices As System.Collections.ObjectModel.Collection(Of Microsoft.Expression.Encoder.Devices.EncoderDevice) = _
            Microsoft.Expression.Encoder.Devices.EncoderDevices.FindDevices(Microsoft.Expression.Encoder.Devices.EncoderDeviceType.Video)

        '利用可能なオーディオデバイスの取得
        Dim audioDevices As System.Collections.ObjectModel.Collection(Of Microsoft.Expression.Encoder.Devices.EncoderDevice) = _
            Microsoft.Expression.Encoder.Devices.EncoderDevices.FindDevices(Microsoft.Expression.Encoder.Devices.EncoderDeviceType.Audio)

        For Each Video As Microsoft.Expression.Encoder.Devices.EncoderDevice In videoDevices
            ComboBox1.Items.Add(Video.Name)
        Next

        For Each Audio As Microsoft.Expression.Encoder.Devices.EncoderDevice In audioDevices
            ComboBox2.Items.Add(Audio.Name)
        Next

        ' This selects the second listed device in each box, or the only one where just one is listed.
        ComboBox1.SelectedIndex = Math.Min(1, ComboBox1.Items.Count - 1)
        ComboBox2.SelectedIndex = Math.Min(1, ComboBox2.Items.Count - 1)

        ' Binding each box's SelectedValue to myWebCam makes the webcam's device properties follow
        ' the selected device name, so picking another entry needs no extra handler.
        Dim bindVideoDevice As New Binding("SelectedValue")
        Dim bindAudioDevice As New Binding("SelectedValue")

        bindVideoDevice.Source = ComboBox1
        bindAudioDevice.Source = ComboBox2

        myWebCam.SetBinding(WebcamControl.Webcam.VideoDeviceProperty, bindVideoDevice)
        myWebCam.SetBinding(WebcamControl.Webcam.AudioDeviceProperty, bindAudioDevice)

        Me.videoPath = "C:\VideoLeapMotion"

        If (Not System.IO.Directory.Exists(Me.videoPath)) Then
            System.IO.Directory.CreateDirectory(Me.videoPath)
        End If

        ' Recordings go to videoPath as WMV, where playButton_Click looks for them.
        myWebCam.VideoDirectory = Me.videoPath

        myWebCam.VidFormat = WebcamControl.VideoFormat.wmv

        ' Rendering fires once per WPF frame, so Update polls the Leap controller at display rate.
        AddHandler System.Windows.Media.CompositionTarget.Rendering, AddressOf Update

        touchIndicator.Width = 15
        touchIndicator.Height = 15
        touchIndicator.StylusTip = System.Windows.Ink.StylusTip.Ellipse

    End Sub

    Private Sub Update(sender As Object, e As EventArgs)

        Dim frame As Leap.Frame = leapController.Frame()
        Dim touching As Boolean = False

        FingersCount = frame.Fingers.Count

        ' Clearing every frame leaves at most one dot on screen, and none once no finger is seen.
        InkCanvas1.Strokes.Clear()

        If (FingersCount > 0) Then
            Dim finger As Leap.Finger = frame.Fingers.Frontmost
            ' The interaction box maps the stabilized tip into 0 to 1 on each axis; for example
            ' normalized (0.25, 0.75) gives tx 480 and ty 270.
            Dim normalized As Leap.Vector = frame.InteractionBox.NormalizePoint(finger.StabilizedTipPosition)

            ' Leap's y grows upward, the screen's downward.
            tx = normalized.x * windowWidth
            ty = (1 - normalized.y) * windowHeight
            ' CInt rounds to the nearest integer, halves to even; the rounded x and y feed the
            ' cursor API while tx and ty keep full precision for the dot.
            x = CInt(tx)
            y = CInt(ty)

            SetCursorPos(x, y)

            touchPoint = New System.Windows.Input.StylusPoint(tx, ty)
            InkCanvas1.Strokes.Add(New System.Windows.Ink.Stroke( _
                New System.Windows.Input.StylusPointCollection(New System.Windows.Input.StylusPoint() {touchPoint}), touchIndicator))

            ' Only the frontmost finger decides touching, and only its touching zone counts.
            touching = (finger.TouchZone = Leap.Pointable.Zone.ZONETOUCHING)
        End If

        ' One touch is one click: the button goes down as the finger starts touching and up as it stops.
        If (touching AndAlso Not leftButtonDown) Then
            apimouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0)
        ElseIf (Not touching AndAlso leftButtonDown) Then
            apimouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)
        End If
        ' Stored after the comparison so the next frame compares against this one; if the finger
        ' disappears while touching, touching is False and a LEFTUP is sent.
        leftButtonDown = touching

    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click

        Image1.Source = Nothing

        recordButton.IsEnabled = True

        ' If StartCapture throws, StopCapture runs and Button2 keeps its state, so no snapshot can
        ' be taken; recordButton is enabled either way.
        Try
            myWebCam.StartCapture()
            Button2.IsEnabled = True
        Catch
            myWebCam.StopCapture()
        End Try

    End Sub

    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button2.Click

        myWebCam.TakeSnapshot()
        myWebCam.StopCapture()

        Dim Dir As New System.IO.DirectoryInfo(ImagePath)

        ' Each PNG in the folder is loaded in turn, so imageFileName and Image1 end on the last
        ' file GetFiles returns, which is the one gouseiButton_Click composites.
        For Each FileInfo In Dir.GetFiles("*.png")

            imageFileName = FileInfo.Name

            Image1.Source = New System.Windows.Media.Imaging.BitmapImage _
                (New Uri(ImagePath + "/" + imageFileName, UriKind.Absolute))


        Next

        Button2.IsEnabled = False

        nextButton.IsEnabled = True

    End Sub

    Private Sub nextButton_Click(sender As Object, e As RoutedEventArgs) Handles nextButton.Click


        ' prevButton is enabled only when a frame before the one about to be shown exists.
        prevButton.IsEnabled = (Index > 0)

        ShowArea.Children.Clear()

        Me.myImage = New System.Windows.Controls.Image()
        With myImage
            .Width = 640
            .Height = 480
            ' The relative URI resolves against the application's base location.
            .Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("Images/" + ImageList(Index), UriKind.Relative))
            .Stretch = System.Windows.Media.Stretch.Fill
        End With

        ResultIndex = Index

        ShowArea.Children.Add(Me.myImage)

        ' With three names, presses show 0, 1 and 2; after the third Index stays 2 and nextButton
        ' is disabled, so the list is never read past its end.
        If (Index >= ImageList.Count - 1) Then
            Index = ImageList.Count - 1
            nextButton.IsEnabled = False
        Else
            Index += 1
        End If

        gouseiButton.IsEnabled = True

        TextBlock1.Text = String.Empty

    End Sub

    Private Sub prevButton_Click(sender As Object, e As RoutedEventArgs) Handles prevButton.Click


        nextButton.IsEnabled = True

        ShowArea.Children.Clear()

        Me.myImage = New System.Windows.Controls.Image()

        ' nextButton has already moved Index past the frame shown, so the frame before it is shown.
        Index = ResultIndex - 1

        With myImage
            .Width = 640
            .Height = 480
            .Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("Images/" + ImageList(Index), UriKind.Relative))
            .Stretch = System.Windows.Media.Stretch.Fill
        End With

        ResultIndex = Index

        ShowArea.Children.Add(Me.myImage)

        ' At index 0 prevButton is disabled, so no press reads a frame before the first. Index then
        ' points at the frame after the one shown, where nextButton goes on.
        If (Index <= 0) Then
            prevButton.IsEnabled = False
        End If
        Index += 1

        gouseiButton.IsEnabled = True

        TextBlock1.Text = String.Empty

    End Sub

    Private Sub gouseiButton_Click(sender As Object, e As RoutedEventArgs) Handles gouseiButton.Click

        ' Both images are converted to Pbgra32 because the WriteableBitmapEx Blit and Invert work
        ' on that pixel format.
        Dim WebCameraImageWB As New System.Windows.Media.Imaging.WriteableBitmap( _
            System.Windows.Media.Imaging.BitmapFactory.ConvertToPbgra32Format( _
                New System.Windows.Media.Imaging.BitmapImage(New Uri(ImagePath + "/" + imageFileName, UriKind.Absolute))))



        Dim BiltImage As New System.Windows.Media.Imaging.WriteableBitmap( _
            System.Windows.Media.Imaging.BitmapFactory.ConvertToPbgra32Format( _
                 New System.Windows.Media.Imaging.BitmapImage(New Uri("Images/" + ImageList(ResultIndex), UriKind.Relative))))

        ' The 790 by 560 source area of the overlay is scaled into the 640 by 480 snapshot at its
        ' origin and blended by the overlay's alpha; the White tint leaves the overlay's colors as
        ' they are.
        WebCameraImageWB.Blit(New System.Windows.Rect() With {.Width = 640, .Height = 480, .X = 0, .Y = 0}, _
                             BiltImage, _
                             New System.Windows.Rect() With {.Width = 790, .Height = 560, .X = 0, .Y = 0}, _
                             System.Windows.Media.Colors.White, _
                             System.Windows.Media.Imaging.WriteableBitmapExtensions.BlendMode.Alpha)

        ' Invert flips the color channels of the whole composite before it is shown and saved.
        WebCameraImageWB.Invert()

        myImage.Source = Nothing

        Image1.Source = Nothing

        Image1.Source = WebCameraImageWB

        Dim encoder = New System.Windows.Media.Imaging.PngBitmapEncoder()
        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(WebCameraImageWB))
        ' FileMode.Create overwrites Test.png, so only the latest composite is kept in
        ' BiltImagePath.
        Using fileStream = System.IO.File.Open(System.IO.Path.Combine(BiltImagePath, "Test.png"), System.IO.FileMode.Create)
            encoder.Save(fileStream)
        End Using

        gouseiButton.IsEnabled = False

        TextBlock1.Text = "合成画像は" + BiltImagePath + "に保存しました。"

        ' With Index reset and both navigation buttons disabled, a new snapshot through Button2 is
        ' needed before another overlay can be chosen.
        Index = 0

        ShowArea.Children.Clear()

        myImage.Source = Nothing

        Image1.Source = Nothing

        nextButton.IsEnabled = False
        prevButton.IsEnabled = False

    End Sub

    Private Sub recordButton_Click(sender As Object, e As RoutedEventArgs) Handles recordButton.Click

        TextBlock1.Text = String.Empty

        recordStopButton.IsEnabled = True
        ' recordStopButton is enabled first so the recording can be ended.
        myWebCam.StartRecording()

    End Sub

    Private Sub recordStopButton_Click(sender As Object, e As RoutedEventArgs) Handles recordStopButton.Click

        recordStopButton.IsEnabled = False
        recordButton.IsEnabled = True
        playButton.IsEnabled = True

        myWebCam.StopRecording()

    End Sub

    Private Sub playButton_Click(sender As Object, e As RoutedEventArgs) Handles playButton.Click

        MediaElement1.Visibility = Windows.Visibility.Visible

        recordButton.IsEnabled = False
        recordStopButton.IsEnabled = False

        Dim Dir As New System.IO.DirectoryInfo(Me.videoPath)

        ' Like the snapshot search, the source ends on the last WMV GetFiles returns, which is the
        ' one played.
        For Each FileInfo In Dir.GetFiles("*.wmv")

            Dim myFileName As String = FileInfo.Name

            MediaElement1.Source = New Uri(Me.videoPath + "/" + myFileName, UriKind.Absolute)

        Next

        MediaElement1.Play()

    End Sub

    Private Sub MediaElement1_MediaEnded(sender As Object, e As RoutedEventArgs) Handles MediaElement1.MediaEnded
        MediaElement1.Stop()
        ' Rewinding to zero makes the next Play start from the beginning, and the buttons return
        ' to the state before playback.
        MediaElement1.Position = TimeSpan.Zero
        playButton.IsEnabled = True
        recordButton.IsEnabled = True
        recordStopButton.IsEnabled = False
        MediaElement1.Visibility = Windows.Visibility.Collapsed
    End Sub

End Class
