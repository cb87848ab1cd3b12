Imports TB_Interface.Imaging
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class Form1
    Private WithEvents VideoIn As TB_Interface.clsInterfaces.VideoInputInterface
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Releases the capture interface created in Form1_Load before the window closes.
        VideoIn.Dispose()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "SELREREX-WebCam_Net Interface DEMO for simple Webcam capturing - www.webcam-demo.example 2008"
        Me.Button1.Text = "START"
        Me.Button2.Text = "STOP"
        Me.Button3.Text = "Format"
        Me.Button4.Text = "Source"
        ' Filling the form and stretching makes every frame fit the window, whatever the camera's
        ' resolution.
        Me.PictureBox1.Dock = DockStyle.Fill
        Me.PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage

        'Create an instance of the DirectShow Interface
        VideoIn = New In_DirectShow.clsDx()

    End Sub

    Private Sub VideoIn_ImageArrayIsReady(ByVal ImageIdentifier As Integer, ByVal ImageSize As System.Drawing.Size, ByVal BitsPerPixel As Integer, ByVal Stride As Integer) Handles VideoIn.ImageArrayIsReady
        Dim mPf As PixelFormat
        ' Bytes per pixel picks the pixel format, e.g. 24 bits per pixel gives 3 and 32 gives 4.
        mPf = PixelFormatInBytes(CInt(BitsPerPixel / 8))

        ' The picture gets a copy of the frame, whose rows are padded like the frame's: GDI+ under
        ' Mono draws no 24-bit bitmap that only wraps the frame buffer. The copy it replaces is
        ' released.
        Dim shown As Image = PictureBox1.Image
        PictureBox1.Image = ArrayToBitmapData(VideoIn.ImageByteArray, ImageSize, mPf, Stride, True)
        If shown IsNot Nothing Then shown.Dispose()

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim cams As New List(Of String)

        'Change the cursor icon
        Cursor.Current = Cursors.AppStarting

        'Detect the devices attached to the computer
        VideoIn.GetCameras(cams)

        ' Clearing first keeps repeated START clicks from listing the same camera twice.
        ComboBox1.Items.Clear()

        'if a capture device was found
        If cams.Count > 0 Then
            'Add all device names to the combobox
            ComboBox1.Items.AddRange(cams.ToArray)

            'Change the cursor icon
            Cursor.Current = Cursors.WaitCursor

            'Connect to the first camera
            VideoIn.ConnectToCamera(cams.Item(0))

            ComboBox1.Text = cams.Item(0)

            'Start capturing
            VideoIn.Play = True

            ' Dongle is only ever raised to Normal here; a higher value is left
            ' unchanged.
            If VideoIn.Dongle < TB_Interface.clsInterfaces.DongleEnum.Normal Then
                VideoIn.Dongle = TB_Interface.clsInterfaces.DongleEnum.Normal
            End If
        Else
            ' With an empty list nothing is connected and Play is not set.
            MessageBox.Show("No capturing device found!")
        End If
        'Change the cursor icon
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'Stop capturing
        VideoIn.Play = False

        'Disconnect to the camera
        VideoIn.DisconnectFromCamera()

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'Check if Format dialog is available
        If VideoIn.HasFormatDialog Then
            'show the Format dialog
            VideoIn.ShowFormatDialog()
        End If
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'Check if the Source dialog is available
        If VideoIn.HasInputDialog Then
            'show the Source dialog
            VideoIn.ShowInputDialog()
        End If
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' An error while switching to a selected camera is shown; Finally always restores the cursor.
        Try
            'Change the cursor icon
            Cursor.Current = Cursors.WaitCursor

            'Disconnect from the actual camera
            VideoIn.DisconnectFromCamera()

            'Connect to the new camera
            VideoIn.ConnectToCamera(ComboBox1.SelectedItem.ToString())

            'Start capturing with the new camera
            VideoIn.Play = True
        Catch ex As Exception
            ' Clearing the list on START comes here too, with no camera selected, and says nothing.
            If ComboBox1.SelectedItem IsNot Nothing Then MessageBox.Show(ex.Message)
        Finally
            'Restore the cursor icon
            Cursor.Current = Cursors.Default
        End Try
    End Sub

End Class
