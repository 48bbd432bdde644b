Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' define class to Reset Server by web page
''' </summary>
Namespace WebRst
''' <summary>
''' Signature of the reset request event. CliIp is the remote address, as text, of the HTTP client
''' that supplied matching credentials.
''' </summary>
Public Delegate Sub RstRequest(ByVal sender As Object, ByVal CliIp As String)

''' <summary>
''' Serves a status page over HTTP and raises RstDem when a request carries matching credentials.
''' The owner pushes status through the write-only properties, and BuildPage reads them on each
''' request. StartSvr must succeed before requests are served, and StopServer ends serving.
''' </summary>
Friend Class WebRst
    Inherits EventArgs
    ''' <summary>
    ''' Raised from the HttpListener asynchronous callback, so handlers may run on a thread-pool
    ''' thread rather than the thread that called StartSvr.
    ''' </summary>
    Event RstDem As RstRequest
    ''' <summary>
    ''' Set by StartSvr and cleared by StopServer. ProcessRequest checks it so that it stops serving
    ''' after shutdown.
    ''' </summary>
    Private WebSvr As HttpListener = Nothing
    ''' <summary>
    ''' Status is kept as the word shown in the page, so the Boolean setters translate True to Open
    ''' and False to Closed.
    ''' </summary>
    Private m_channel1Status As String = "Closed"
    Private m_channel2Status As String = "Closed"
    ''' <summary>
    ''' Maximum and connected counts are rendered as connected/maximum: 3 connected out of 10 shows
    ''' as 3/10.
    ''' </summary>
    Private m_channel1MaxCli As Integer = 0
    Private m_channel2MaxCli As Integer = 0
    Private m_chan1conCli As Integer = 0
    Private m_chan2conCli As Integer = 0
    Private m_MirrorStatus As String = "Closed"
    Private m_MirrorMaxCli As Integer = 0
    Private m_Mirrorconncli As Integer = 0
    ''' <summary>
    ''' Compared verbatim and case-sensitively with the Usr and Pwd query values. The User and
    ''' Password setters replace these defaults.
    ''' </summary>
    Private m_Usr As String = "Utls"
    Private m_Pwd As String = "Utls"
    Private m_Sname As String = ""
    ''' <summary>
    ''' Has no default, so it stays Nothing until RunSince is set. BuildPage puts it in place of the
    ''' running-since label.
    ''' </summary>
    Private m_Run As String
    '
    '----------------------------------------------------------------
    Public WriteOnly Property channel1Status() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                m_channel1Status = "Open"
            Else
                m_channel1Status = "Closed"
            End If
        End Set
    End Property
    Public WriteOnly Property channel2Status() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                m_channel2Status = "Open"
            Else
                m_channel2Status = "Closed"
            End If
        End Set
    End Property
    Public WriteOnly Property channel1MaxCli() As Integer
        Set(ByVal value As Integer)
            m_channel1MaxCli = value
        End Set
    End Property
    Public WriteOnly Property channel2MaxCli() As Integer
        Set(ByVal value As Integer)
            m_channel2MaxCli = value
        End Set
    End Property
    Public WriteOnly Property chan1conCli() As Integer
        Set(ByVal value As Integer)
            m_chan1conCli = value
        End Set
    End Property
    Public WriteOnly Property chan2conCli() As Integer
        Set(ByVal value As Integer)
            m_chan2conCli = value
        End Set
    End Property
    Public WriteOnly Property MirrorStatus() As Boolean
        Set(ByVal value As Boolean)
            If value Then
                m_MirrorStatus = "Open"
            Else
                m_MirrorStatus = "Closed"
            End If
        End Set
    End Property
    Public WriteOnly Property MirrorMaxCli() As Integer
        Set(ByVal value As Integer)
            m_MirrorMaxCli = value
        End Set
    End Property
    Public WriteOnly Property Mirrorconncli() As Integer
        Set(ByVal value As Integer)
            m_Mirrorconncli = value
        End Set
    End Property
    Public WriteOnly Property ServeurName() As String
        Set(ByVal value As String)
            m_Sname = value
        End Set
    End Property
    Public WriteOnly Property User() As String
        Set(ByVal value As String)
            m_Usr = value
        End Set
    End Property
    Public WriteOnly Property Password() As String
        Set(ByVal value As String)
            m_Pwd = value
        End Set
    End Property
    Public WriteOnly Property RunSince() As String
        Set(ByVal value As String)
            m_Run = value
        End Set
    End Property
    Public Sub New()
        If Environment.OSVersion.ToString = "Windows 2000" Then

        End If
    End Sub


    '
    '------------------------------------------------------------
    Public Function StartSvr() As Boolean
        Dim PrvIP As String
        PrvIP = GetPrivateIP()
        Try
            WebSvr = New HttpListener
            WebSvr.Prefixes.Add("http://" & PrvIP & "/")
            WebSvr.Start()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "SXBlue Server")
            Return False
        End Try
        ' Only one accept is pending at a time. ProcessRequest arms the next one after each
        ' request.
        WebSvr.BeginGetContext(New AsyncCallback(AddressOf ProcessRequest), WebSvr)
        Return True
    End Function
    ''' <summary>
    ''' Clearing WebSvr after stopping lets a callback that still fires see Nothing and exit.
    ''' </summary>
    Public Function StopServer() As Boolean
        WebSvr.Stop()
        WebSvr.Close()
        WebSvr.Abort()
        WebSvr = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Handles one request. A request without a query string gets the status page. Any query is
    ''' treated as a reset attempt and checked against the stored credentials. The reply is written
    ''' with an explicit length before the listener is re-armed.
    ''' </summary>
    Private Sub ProcessRequest(ByVal result As IAsyncResult)
        Dim Listener As HttpListener
        Dim Context As HttpListenerContext
        Dim Request As HttpListenerRequest
        Dim Response As HttpListenerResponse
        Dim Buffer As Byte()
        Dim userName() As String, Pwd() As String
        Dim strResp As String

        ' After StopServer the pending callback still fires. Returning here leaves the listener
        ' un-armed.
        If WebSvr Is Nothing Then Exit Sub
        ' The listener that was passed as state when the accept was armed.
        Listener = result.AsyncState
        Try
            Context = Listener.EndGetContext(result)
        Catch ex As Exception
            ' The listener was stopped meanwhile.
            Exit Sub
        End Try
        Try
            Request = Context.Request
            Dim CliIp As String

            ' Passed to RstDem so the handler knows which client asked for the reset.
            CliIp = Request.RemoteEndPoint.Address.ToString
            ' Any query parameter, even an unrelated one, sends the request to the credential
            ' branch, where a missing Usr or Pwd yields the 401 page.
            If Request.QueryString.AllKeys.Length = 0 Then
                ' return the base page
                Buffer = System.Text.Encoding.UTF8.GetBytes(BuildPage())
            Else
                userName = Request.QueryString.GetValues("Usr")
                Pwd = Request.QueryString.GetValues("Pwd")
                ' Only the first value of each parameter is compared, so ?Usr=a&Usr=b compares a.
                ' The Nothing checks come first because GetValues returns Nothing for an absent
                ' key.
                If userName IsNot Nothing AndAlso Pwd IsNot Nothing AndAlso userName(0) = m_Usr And Pwd(0) = m_Pwd Then
                    ' The event fires before the confirmation page is sent, so a handler that
                    ' blocks delays the reply.
                    RaiseEvent RstDem(Me, CliIp)
                    strResp = "<html>" & vbNewLine
                    strResp &= "<head>" & vbNewLine
                    strResp &= "<meta content=""text/html; charset=ISO-8859-1"""
                    strResp &= "http-equiv=""content-type""><meta http-equiv =""refresh"" content=""5;URL=window.history.back()"">" & vbNewLine
                    strResp &= "<title></title>" & vbNewLine
                    strResp &= "</head>" & vbNewLine
                    strResp &= "<body" & vbNewLine
                    strResp &= "style=""color: rgb(0, 0, 0); background-color: rgb(153, 255, 255);"" alink=""#000099"" link=""#000099"" vlink=""#990099"">"
                    strResp &= "<div style=""text-align: center;""><big style=""text-decoration: underline; color: rgb(51, 102, 255);""><big"
                    strResp &= " style=""font-style: italic;""><big><span style=""font-weight: bold;"">UtlsServer</span></big></big></big><br>"
                    strResp &= "</div>" & vbNewLine
                    strResp &= "<br><br><big><span style=""font-weight: bold;"">Server reset done !</span></big><br><br>"
                    strResp &= "<span style=""font-weight: bold;"">Please wait a minute before trying a New DIP connection.</span><br><br></body>" & vbNewLine
                    strResp &= "</html>" & vbNewLine
                    Buffer = System.Text.Encoding.UTF8.GetBytes(strResp)

                Else
                    ' Wrong or missing credentials still get a normal response. The 401 appears
                    ' only as page text, not as the HTTP status code.
                    strResp = "<html>" & vbNewLine
                    strResp &= "<head>" & vbNewLine
                    strResp &= "<meta content=""text/html; charset=ISO-8859-1"""
                    strResp &= "http-equiv=""content-type"">" & vbNewLine
                    strResp &= "<meta http-equiv =""refresh"" content=""5;URL=window.history.back()"">"
                    strResp &= "<title></title>" & vbNewLine
                    strResp &= "</head><body>" & vbNewLine
                    strResp &= "<big><big><big><span style=""font-weight: bold;"">http ERROR 401 Unauthorized.</span></big></big></big><br>"
                    strResp &= "<br><big style=""font-weight: bold;"">Check user name and password</big><br>" & vbNewLine
                    strResp &= "</body>" & vbNewLine
                    strResp &= "</html>" & vbNewLine

                    Buffer = System.Text.Encoding.UTF8.GetBytes(strResp)

                End If
            End If
            Response = Context.Response
            ' The content length must be set before the first write to the output stream.
            Response.ContentLength64 = Buffer.Length
            Response.OutputStream.Write(Buffer, 0, Buffer.Length)
            ' Closing sends the response. Abort in the catch drops the connection instead.
            Response.Close()
        Catch ex As Exception
            ' The client left, or the page could not be built: the next request is still served.
            Context.Response.Abort()
        End Try
        ' Re-arming outside the Try means a failed request does not stop the listener from
        ' accepting the next one.
        Listener.BeginGetContext(New AsyncCallback(AddressOf ProcessRequest), WebSvr)

    End Sub

    ''' <summary>
    ''' Reads svrtst.html from the application folder and splices the current status into it. The
    ''' labels must appear in the file in the order searched below. If the file is absent, a
    ''' built-in not-found page is returned.
    ''' </summary>
    Private Function BuildPage() As String
        Dim Page As String
        Dim FName As String = Application.StartupPath & "\svrtst.html"
        Dim Pos As Integer
        If File.Exists(FName) Then
            Dim reader As FileStream = New FileStream(FName, FileMode.Open, FileAccess.Read)
            Dim stream As StreamReader = New StreamReader(reader)
            Page = stream.ReadToEnd()
            reader.Close()
            stream.Close()
            reader.Dispose()
            stream.Dispose()
            '
            ' start check svrtst.html 
            '
            Pos = Page.IndexOf("Dip channel 1 :", 0)
            ' 15 is the length of the label, so the text lands right after the colon, giving "Dip
            ' channel 1 : Open".
            Page = Page.Insert(Pos + 15, " " & m_channel1Status)
            Pos = Page.IndexOf("Dip channel 2 :", Pos + 2)
            Page = Page.Insert(Pos + 15, " " & m_channel2Status)
            ' "Mirror :" is 8 characters long, hence the offset of 8.
            Pos = Page.IndexOf("Mirror :", Pos + 2)
            Page = Page.Insert(Pos + 8, " " & m_MirrorStatus)
            ' A second pass over the same three labels, this time appending the connected/maximum
            ' counts.
            Pos = Page.IndexOf("Dip channel 1 :", Pos + 2)
            Page = Page.Insert(Pos + 15, " " & m_chan1conCli.ToString & "/" & m_channel1MaxCli.ToString)
            Pos = Page.IndexOf("Dip channel 2 :", Pos + 2)
            Page = Page.Insert(Pos + 15, " " & m_chan2conCli.ToString & "/" & m_channel2MaxCli.ToString)
            Pos = Page.IndexOf("Mirror :", Pos + 2)
            Page = Page.Insert(Pos + 8, " " & m_Mirrorconncli.ToString & "/" & m_MirrorMaxCli.ToString)
            ' Searched from the start again. The 11-character label text is removed and the server
            ' name is put in its place.
            Pos = Page.IndexOf("Server name", 0)
            Page = Page.Remove(Pos, 11)
            Page = Page.Insert(Pos, m_Sname)
            ' The whole 22-character label is replaced, so the RunSince value must carry any
            ' caption itself.
            Pos = Page.IndexOf("Server running since :", 0)
            Page = Page.Remove(Pos, 22)
            Page = Page.Insert(Pos, m_Run)

        Else
            ' Fallback page when the template is absent. The caller still sends it as a normal
            ' response.
            Page = "<html>" & vbNewLine
            Page += "<head> <meta content=""text/html; charset=ISO-8859-1""" & vbNewLine
            Page += "http-equiv=""content-type"">" & vbNewLine
            Page += "<title>Error...</title>" & vbNewLine
            Page += "</head><body> <style=""color: rgb(0, 0, 0); background-color: rgb(51, 255, 255);"" "
            Page += "alink=""#000099"" link=""#000099"" vlink=""#990099"">" & vbNewLine
            Page += "<big style=""font-weight: bold; font-style: italic;""><big>Error http 404 <BR>File "
            Page += "not found ...</big></big><br>" & vbNewLine
            Page += "</body>" & vbNewLine
            Page += "</html>" & vbNewLine
        End If
        Return Page
    End Function
    ''' <summary>
    ''' Returns the last IPv4 address that the host name resolves to, or an empty string if there is
    ''' none. IPv6 addresses are skipped.
    ''' </summary>
    Private Function GetPrivateIP() As String
        ' return private IP Address eg. "192.168.1.106"
        Dim IPAddr As String = ""
        Dim strHostName As String = Dns.GetHostName()
        Dim HostAddress() As IPAddress = Dns.GetHostAddresses(strHostName)
        For Each ipadr As IPAddress In HostAddress
            If ipadr.AddressFamily = AddressFamily.InterNetwork Then
                IPAddr = ipadr.ToString
            End If
        Next
        Return IPAddr
    End Function

End Class
End Namespace
