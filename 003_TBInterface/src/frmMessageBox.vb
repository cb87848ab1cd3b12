Imports System.IO

''' <summary>
''' The form shows a message, can count down to hide itself, and can show a picture below the
''' message.
''' </summary>
Public Class frmMessageBox

    ''' <summary>
    ''' The number of ticks left before the form hides; the timer decrements it.
    ''' </summary>
    Private UnvisibleTime As Integer
    ''' <summary>
    ''' When True, closing the form only hides it, because FormClosing then cancels the close.
    ''' </summary>
    Public ExitAktiv As Boolean

    Overloads Property Message() As String
        Set(ByVal value As String)
            lblMessage.Text = value
        End Set
        Get
            Return lblMessage.Text
        End Get
    End Property

    Overloads Sub ShowMessage(ByVal Message As String, Optional ByVal AutoUnvisibleSeconds As Integer = 10)

        Me.Text = "Message - " & My.Application.Info.AssemblyName

        lblMessage.Text = Message
        If AutoUnvisibleSeconds > 0 Then
            UnvisibleTime = AutoUnvisibleSeconds
            If AutoUnvisibleSeconds > -1 Then TimerUnvisible.Enabled = True

        Else
            ' Without auto-hide the countdown of an earlier message stops.
            TimerUnvisible.Enabled = False
        End If
        btnOK.Text = "OK"

        Me.Show()
        ' A height of 180 fits the message alone; ShowPicture adds the picture's height to it and
        ' places the picture at top 180.
        Me.Height = 180
        ' Centering comes after the height is set, because CenterForm uses Me.Height.
        CenterForm()

    End Sub

    Overloads Sub ShowPicture(ByVal Img As Image)

        ' The picture shown before is released.
        If pic.Image IsNot Nothing AndAlso pic.Image IsNot Img Then pic.Image.Dispose()
        pic.Image = Img
        Me.Height = 180 + pic.Image.Height
        ' For example, a form 400 wide with a picture 300 wide gives Left = 50.
        pic.Left = CInt((Me.Width - pic.Width) / 2)
        pic.Top = 180

        CenterForm()

    End Sub

    Overloads Sub ShowPicture(ByVal FileName As String)

        Dim f As New FileInfo(FileName)
        ' A missing file returns silently and leaves the current picture in place.
        If Not f.Exists Then Exit Sub
        ' A copy is shown, so the file is not kept locked.
        Using Bmp As New System.Drawing.Bitmap(f.FullName)
            ShowPicture(New System.Drawing.Bitmap(Bmp))
        End Using

    End Sub


    Private Sub CenterForm()

        Me.Left = CInt((Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2)
        Me.Top = CInt((Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2)

    End Sub


    Private Sub TimerUnvisible_Tick(sender As Object, e As System.EventArgs) Handles TimerUnvisible.Tick

        ' Starting from 10, the button shows 10 down to 0. On the tick that shows 0, the count
        ' drops to -1 and the form hides, so eleven ticks in all.
        btnOK.Text = "OK (" & UnvisibleTime & "s)"
        ' The button is repainted at once instead of waiting for the next paint cycle.
        btnOK.Refresh()
        UnvisibleTime -= 1
        If UnvisibleTime < 0 Then
            TimerUnvisible.Enabled = False
            Me.Visible = False
        End If

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Me.Visible = False
    End Sub

    Private Sub frmMessageBox_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not ExitAktiv Then Exit Sub

        e.Cancel = True
        Me.Visible = False

    End Sub

    Private Sub btnStopTimer_Click(sender As System.Object, e As System.EventArgs) Handles btnStopTimer.Click
        ' The form stays visible and the button keeps its last count until OK is pressed.
        TimerUnvisible.Enabled = False
    End Sub

End Class
