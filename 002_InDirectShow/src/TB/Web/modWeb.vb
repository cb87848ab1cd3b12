' Network and text helpers: HTML entity escaping, HTTP and FTP downloads into byte arrays, and
' wrappers that decode those bytes into strings. ReadWebSite and the string ReadFileFromFtp turn
' Nothing, the byte readers' failure signal, into an empty string, and the fixed remote queries
' for browser and external IP are thin ReadWebSite calls. ReadExternalUserName instead drives a
' WebBrowser control and pumps messages while it waits.
Namespace TB.Web
Public Module modWeb

    ''' <summary>
    ''' Ampersands are escaped first so the entities added by the later replacements are not escaped
    ''' again; '&gt;' is left unchanged.
    ''' </summary>
    Function HtmlUrlEncode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder(s)
        Return sb.Replace("&", "&amp;") _
            .Replace("<", "&lt;") _
            .Replace("""", "&quot;") _
            .Replace("'", "&#39;") _
            .ToString()
    End Function

    Function HtmlUrlDecode(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder(s)
        Return sb.Replace("&amp;", "&") _
            .Replace("&lt;", "<") _
            .Replace("&quot;", """") _
            .Replace("&#39;", "'") _
            .ToString()
    End Function


    Public Function ReadExternalUserName() As String
        ' The WebBrowser control needs a single-threaded apartment thread, and navigation only
        ' progresses while messages are pumped, hence the DoEvents calls.
        Dim c As New System.Windows.Forms.WebBrowser

        Dim TimeOut As Date = Now

        Try
            c.Navigate("http://www.vendor-site.example/static/username.aspx")
            Application.DoEvents()
            Do
                ' Waits about five seconds at most; on timeout whatever DocumentText holds by then
                ' is returned.
                If Now.Subtract(TimeOut).TotalSeconds > 5 Then Exit Do
                If c.Url IsNot Nothing AndAlso c.IsBusy = False Then Exit Do
                Threading.Thread.Sleep(10)
                Application.DoEvents()
            Loop
        Catch ex As Exception
            c.Dispose()
            Return ""
        End Try
        ReadExternalUserName = c.DocumentText
        c.Dispose()
        c = Nothing
    End Function
    Public Function ReadBrowser() As String
        Return ReadWebSite("http://www.vendor-site.example/static/browser.aspx")
    End Function

    Public Function ReadExternalIp() As String
        Return ReadWebSite("http://www.vendor-site.example/static/ip.aspx")
    End Function

    Public Function ReadFileFromFtp(ByVal Url As String, ByVal UserName As String, ByVal Password As String, ByVal enc As Text.Encoding) As String
        Dim d As Byte() = ReadFileFromFtp(Url, UserName, Password)
        If d Is Nothing Then Return ""
        Return enc.GetString(d)
    End Function

    ''' <summary>
    ''' Copies the response in 4096-byte chunks until Read returns 0. Failures go to the debug
    ''' output and return Nothing; Finally closes stream and response on every path and ignores
    ''' errors while closing.
    ''' </summary>
    Public Function ReadFileFromFtp(ByVal Url As String, ByVal UserName As String, ByVal Password As String) As Byte()
        Dim ftpRequest As System.Net.FtpWebRequest
        Dim ftpStream As System.IO.Stream
        Dim ftpResponse As System.Net.WebResponse

        ftpStream = Nothing
        ftpResponse = Nothing

        Try
            ftpRequest = System.Net.FtpWebRequest.Create(New Uri(Url))
            ftpRequest.Credentials = New Net.NetworkCredential(UserName, Password)

            ftpResponse = ftpRequest.GetResponse()
            ftpStream = ftpResponse.GetResponseStream()

            Dim readBytes As Integer
            Dim buffer(4096) As Byte

            Dim ms As New System.IO.MemoryStream

            Do
                readBytes = ftpStream.Read(buffer, 0, 4096)
                If readBytes > 0 Then
                    ms.Write(buffer, 0, readBytes)
                End If
            Loop While readBytes > 0

            Return ms.ToArray
        Catch ex As Exception
            Debug.WriteLine("modTb:modWeb:ReadFileFromFtp:" & ex.Message & " url=" & Url)
        Finally
            Try
                If ftpStream IsNot Nothing Then ftpStream.Close()
            Catch ex As Exception
            End Try
            Try
                If ftpResponse IsNot Nothing Then ftpResponse.Close()
            Catch ex As Exception
            End Try
        End Try
        Return Nothing
    End Function

    Public Function ReadWebSite(ByVal Url As String) As String
        Return ReadWebSite(Url, Text.Encoding.UTF8)
    End Function
    ''' <summary>
    ''' The decoded text is cut at the first null character, so "abc", a null and "def" give "abc";
    ''' a failed download gives an empty string.
    ''' </summary>
    Public Function ReadWebSite(ByVal Url As String, ByVal enc As Text.Encoding) As String
        Dim d As Byte() = ReadFileFromWebSite(Url)
        If d Is Nothing Then Return ""
        Dim newstring As String = enc.GetString(d)
        If newstring.Contains(vbNullChar) Then
            newstring = newstring.Substring(0, newstring.IndexOf(CChar(vbNullChar)))
        End If
        Return newstring
    End Function

    ''' <summary>
    ''' Same chunked copy as the FTP reader; GetResponse throws on HTTP error statuses, so those end
    ''' in Nothing too.
    ''' </summary>
    Public Function ReadFileFromWebSite(ByVal URL As String) As Byte()
        Dim request As System.Net.HttpWebRequest
        Dim stream As System.IO.Stream
        Dim response As System.Net.HttpWebResponse = Nothing
        stream = Nothing

        Try

            request = System.Net.WebRequest.Create(URL)
            response = request.GetResponse()
            stream = response.GetResponseStream()

            Dim readBytes As Integer
            Dim buffer(4096) As Byte

            Dim ms As New System.IO.MemoryStream

            Do
                readBytes = stream.Read(buffer, 0, 4096)
                If readBytes > 0 Then
                    ms.Write(buffer, 0, readBytes)
                End If
            Loop While readBytes > 0

            Return ms.ToArray
        Catch ex As Exception
            Debug.WriteLine("modTb:modWeb:ReadFileFromWebSite:" & ex.Message & " url=" & URL)
        Finally
            Try
                If stream IsNot Nothing Then stream.Close()
            Catch ex As Exception
            End Try
            Try
                If response IsNot Nothing Then response.Close()
            Catch ex As Exception
            End Try
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads through a UTF-8 StreamReader in 1024-character blocks and re-encodes what it
    ''' collected. On failure it returns what was gathered, possibly an empty array, but never
    ''' Nothing.
    ''' </summary>
    Public Function ReadFileFromWebSite_Old(ByVal Url As String) As Byte()
        Dim list As New List(Of Char)
        Try
            Dim iMaxBuffer As Integer = 1024 ' 1K
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(Url)
            Dim response As System.Net.WebResponse = request.GetResponse()
            ' Text is decoded as UTF-8 here and turned back into UTF-8 bytes below.
            Dim sr As New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)

            Dim carray() As Char
            While sr.EndOfStream = False
                carray = New Char(iMaxBuffer - 1) {}
                ' Only the characters that Read delivered are kept.
                list.AddRange(carray.Take(sr.Read(carray, 0, carray.Length)))
            End While

            request = Nothing
            sr.Dispose()
            sr = Nothing
        Catch ex As Exception
            Debug.WriteLine("error in modTB:ReadWebSite: " & ex.Message & " url=" & Url)
        End Try
        Return System.Text.Encoding.UTF8.GetBytes(list.ToArray)
    End Function


    ''' <summary>
    ''' Takes the first address DNS lists for the local host name, whatever its address family, and
    ''' falls back to loopback text if the lookup throws.
    ''' </summary>
    Public Function IpAddress() As String
        Try
            IpAddress = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName)(0).ToString
        Catch ex As Exception
            IpAddress = "127.0.0.1"
        End Try
    End Function

End Module
End Namespace
