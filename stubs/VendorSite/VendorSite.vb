' Stand-in for the vendor's web pages that TB.Web.ReadExternalIp and ReadBrowser read: that site
' can't be reached from here. Started as "mono VendorSite.exe http://*:8080/", it answers on the
' prefix given (that one when none is given) until it is stopped: /static/ip.aspx with the caller's
' address, /static/browser.aspx with the request's User-Agent, anything else with 404. The callers'
' fixed address reaches it through the proxy setting (http_proxy=http://127.0.0.1:8080).
Imports System.Net

Module VendorSite

    Sub Main(ByVal Args As String())
        Using server As New HttpListener()
            server.Prefixes.Add(If(Args.Length > 0, Args(0), "http://*:8080/"))
            server.Start()
            Do
                Dim ctx As HttpListenerContext = server.GetContext()
                Dim body As String = ""
                Select Case ctx.Request.Url.AbsolutePath
                    Case "/static/ip.aspx" : body = ctx.Request.RemoteEndPoint.Address.ToString()
                    Case "/static/browser.aspx" : body = If(ctx.Request.UserAgent, "")
                    Case Else : ctx.Response.StatusCode = 404
                End Select
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Loop
        End Using
    End Sub

End Module
