Imports System.Reflection

''' <summary>
''' Drives windows as a user would: pumps the message loop and answers the modal windows that the
''' code under test opens.
''' </summary>
Friend Module UI

    ''' <summary>Pumps messages until Done gives True or Ms milliseconds pass; returns Done.</summary>
    Function PumpUntil(ByVal Done As Func(Of Boolean), Optional ByVal Ms As Integer = 3000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If Done() Then Return True
            Threading.Thread.Sleep(10)
        Loop While sw.ElapsedMilliseconds < Ms
        Return Done()
    End Function

    ''' <summary>
    ''' Runs Work; each modal window it opens gets the next answer of Answers (or its Escape when
    ''' none is left). Returns the text of each window answered, message boxes included.
    ''' </summary>
    Function Answering(ByVal Work As Action, ParamArray Answers As Action(Of Form)()) As List(Of String)
        Dim seen As New List(Of String)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso x.Tag Is Nothing)
                               If f Is Nothing Then Return
                               f.Tag = "answered"
                               seen.Add(WindowText(f))
                               If seen.Count <= Answers.Length Then Answers(seen.Count - 1)(f) Else f.Close()
                           End Sub
        t.Start()
        Try
            Work()
        Finally
            t.Dispose()
        End Try
        Return seen
    End Function

    ''' <summary>Clicks the button whose text is Text.</summary>
    Function Click(ByVal Text As String) As Action(Of Form)
        Return Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = Text).PerformClick()
    End Function

    ''' <summary>Types Text into the window's text box, then clicks OK.</summary>
    Function Typing(ByVal Text As String) As Action(Of Form)
        Return Sub(f)
                   f.Controls.OfType(Of TextBox).First().Text = Text
                   Click("OK")(f)
               End Sub
    End Function

    ' The title, the controls' texts and, for a message box, its message.
    Private Function WindowText(ByVal f As Form) As String
        Dim s As String = f.Text
        For Each c As Control In f.Controls
            s &= "|" & c.Text
        Next
        Dim msg As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If msg IsNot Nothing Then s &= "|" & CStr(msg.GetValue(f))
        Return s
    End Function

    ''' <summary>A private field of Obj, as the tests can't reach it otherwise.</summary>
    Function Field(ByVal Obj As Object, ByVal Name As String) As Object
        Return Obj.GetType().GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Obj)
    End Function

    ''' <summary>The number of light pixels (the stand-in camera's name) in rows From to Till of Bmp.</summary>
    Function LightPixels(ByVal Bmp As Bitmap, ByVal From As Integer, ByVal Till As Integer) As Integer
        Dim n As Integer
        For y As Integer = From To Till
            For x As Integer = 0 To Bmp.Width - 1
                If Bmp.GetPixel(x, y).GetBrightness() > 0.9 Then n += 1
            Next
        Next
        Return n
    End Function

End Module
