' Stand-in for the webcams behind DirectShow: the cameras named in the environment variable
' DX_CAMERAS ("Webcam;TV Card|Composite,S-Video": names separated by ";", a name followed by "|"
' and its crossbar inputs), the formats they offer and the frames they draw.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Friend Class Device
    Friend ReadOnly Name As String
    Friend ReadOnly Inputs As String()

    ' The formats each camera output pin offers.
    Friend Shared ReadOnly Formats As Size() = {New Size(160, 120), New Size(320, 240), New Size(640, 480)}

    Private Sub New(ByVal Entry As String)
        Dim parts As String() = Entry.Split("|"c)
        Name = parts(0).Trim()
        Inputs = If(parts.Length > 1, parts(1).Split(","c), New String() {})
    End Sub

    Friend Shared Function All() As List(Of Device)
        Dim L As New List(Of Device)
        For Each entry As String In If(Environment.GetEnvironmentVariable("DX_CAMERAS"), "").Split(";"c)
            If entry.Trim().Length > 0 Then L.Add(New Device(entry))
        Next
        Return L
    End Function

    ' Draws frame number FrameNumber: a bar that moves from frame to frame and the camera's name,
    ' as a 24-bit DIB with its rows bottom-up, into unmanaged memory.
    Friend Function DrawFrame(ByVal Format As Size, ByVal FrameNumber As Integer, ByRef Stride As Integer) As IntPtr
        Using bmp As New Bitmap(Format.Width, Format.Height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.DarkSlateBlue)
                g.FillRectangle(Brushes.Orange, (FrameNumber * 8) Mod Format.Width, 0, 16, Format.Height)
                g.DrawString(Name & " #" & FrameNumber, SystemFonts.DefaultFont, Brushes.White, 4, Format.Height \ 4)
            End Using
            Dim data As BitmapData = bmp.LockBits(New Rectangle(Point.Empty, Format), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            Stride = data.Stride
            Dim row(Stride - 1) As Byte
            Dim bits As IntPtr = Marshal.AllocHGlobal(Stride * Format.Height)
            For y As Integer = 0 To Format.Height - 1
                Marshal.Copy(data.Scan0 + y * Stride, row, 0, Stride)
                Marshal.Copy(row, 0, bits + (Format.Height - 1 - y) * Stride, Stride)
            Next
            bmp.UnlockBits(data)
            Return bits
        End Using
    End Function

    ' A plain modal window: the offered formats with Current chosen, and OK or Cancel.
    ' Returns the chosen format, or Current on Cancel.
    Friend Shared Function ChooseFormat(ByVal Current As Size) As Size
        Using f As New Form With {.Text = "Format", .Name = "FormatPage"}
            Dim list As New ListBox With {.Name = "Formats", .Dock = DockStyle.Top}
            For Each s As Size In Formats
                list.Items.Add(s.Width & "x" & s.Height)
            Next
            list.SelectedIndex = Array.IndexOf(Formats, Current)
            AddButtons(f, True)
            f.Controls.Add(list)
            If f.ShowDialog() = DialogResult.OK AndAlso list.SelectedIndex >= 0 Then Return Formats(list.SelectedIndex)
            Return Current
        End Using
    End Function

    ' A plain modal window titled with the camera's name that shows its current format.
    Friend Sub ShowProperties(ByVal Current As Size)
        Using f As New Form With {.Text = Name, .Name = "DevicePage"}
            f.Controls.Add(New Label With {.Name = "Format", .Dock = DockStyle.Top, .Text = "Format: " & Current.Width & "x" & Current.Height})
            AddButtons(f, False)
            f.ShowDialog()
        End Using
    End Sub

    Private Shared Sub AddButtons(ByVal f As Form, ByVal WithCancel As Boolean)
        f.AcceptButton = New Button With {.Name = "OK", .Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        f.Controls.Add(f.AcceptButton)
        If WithCancel Then
            f.CancelButton = New Button With {.Name = "Cancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            f.Controls.Add(f.CancelButton)
        End If
    End Sub
End Class
