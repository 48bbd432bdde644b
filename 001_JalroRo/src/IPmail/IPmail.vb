Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Namespace IPmail
''' <summary>
''' Set Version, LicStat and OpenPrt before GetInternetIP, and call SetMailConfig before SendMail,
''' since those values feed the request and the SMTP client.
''' </summary>
Friend Class IPmail
    Dim Smtp As String
    Dim Usr As String
    Dim Pwd As String
    Dim Mluser As String
    Dim Ssl As Boolean = False


    Dim Prt As Integer
    Dim Dest() As String
    Dim Lic As Boolean

    Dim Ver As String
    Dim OpenPort As String

    WriteOnly Property LicStat() As Boolean
        Set(ByVal value As Boolean)
            Lic = value
        End Set
    End Property

    WriteOnly Property Version() As String
        Set(ByVal value As String)
            Ver = value
        End Set
    End Property

    WriteOnly Property OpenPrt() As String
        Set(ByVal value As String)
            OpenPort = value
        End Set
    End Property

    Function GetPrivateIP() As String
        Dim Theip As String = ""
        Dim Address() As IPAddress

        Address = Dns.GetHostAddresses(Dns.GetHostName)
        For Each Ipadd As IPAddress In Address
            ' The last IPv4 address listed wins; with none, an empty string is returned.
            If Ipadd.AddressFamily = AddressFamily.InterNetwork Then
                Theip = Ipadd.ToString
            End If
        Next
        Return Theip
    End Function

    Function GetInternetIP() As String
        Dim objResponse As HttpWebResponse = Nothing
        Dim objReader As StreamReader = Nothing
        Dim ip As String
        Dim tmpdlIP As Integer
        Dim startLoc As Integer
        ip = "Not available"

        Dim req As String
        Dim server As System.Net.HttpWebRequest
        Dim Mx As Boolean = False 'pour utiliser une autre source d'adresse si jamais une erreur

        ' At most two attempts are made: if this request yields an empty result, the loop retries
        ' once against the second source.
        req = "http://ip-service.example/Ipadr.php?usr=Server&Ver=" & Ver & "&Lc=" & Lic.ToString & ":" & OpenPort
        While True
            Try
                server = HttpWebRequest.Create(req)
                objResponse = server.GetResponse
                objReader = New StreamReader(objResponse.GetResponseStream)
                ip = objReader.ReadToEnd
                ip = ip.ToUpper
                ' Upper-casing lets "IP IS " match in any case; the address ends at the next line
                ' feed, or at "<" when that line feed lies past index 16.
                startLoc = ip.IndexOf("IP IS ") + 6
                tmpdlIP = ip.IndexOf(Chr(10), startLoc)
                If tmpdlIP > 16 Then tmpdlIP = ip.IndexOf("<", startLoc)
                ip = ip.Substring(startLoc, tmpdlIP - startLoc)
            Catch ex As Exception
                ' Any parse or network error gives "", which triggers the fallback request.
                ip = ""
            Finally
                If Not objResponse Is Nothing Then objResponse.Close()
                If Not objReader Is Nothing Then objReader.Close()
            End Try
            If ip = "" And Mx = False Then
                Mx = True
                req = "http://ip-lookup.example/ip.php"
            Else
                Exit While
            End If

        End While

        Return ip
    End Function

    Function SendMail(ByVal Msg As String) As Boolean
        Dim usrfrom As String
        Dim usrto As String
        Dim i As Integer
        Dim subj As String

        usrfrom = Mluser
        usrto = Dest(0)
        subj = "New server IP"


        Dim msys As System.Net.Mail.MailMessage
        msys = New System.Net.Mail.MailMessage(usrfrom, usrto, subj, Msg)
        For i = 1 To Dest.Length - 1
            ' Recipients the MailMessage rejects are skipped silently.
            Try
                msys.To.Add(Dest(i))
            Catch ex As Exception
            End Try
        Next

        Dim client As New System.Net.Mail.SmtpClient()

        client.EnableSsl = Ssl
        client.Host = Smtp
        client.Port = Prt
        client.UseDefaultCredentials = False
        client.Credentials = New System.Net.NetworkCredential(Usr, Pwd)

        Try
            client.Send(msys)
        Catch e As Exception
            MessageBox.Show(e.Message)
            Return False
        Finally
            msys.Dispose()
            client.Dispose()
        End Try

        Return True

    End Function

    Function SetMailConfig(ByVal Mlcfg As String) As Boolean

        Dim tmpstr() As String
        ' The last 5 characters are dropped before splitting, so a string shorter than 5 throws.
        Mlcfg = Mlcfg.Remove(Mlcfg.Length - 5, 5)


        ' Field order: 0 host, 1 user, 2 password, 3 port, 4 sender, 5 SSL flag, 6 onward
        ' recipients.
        tmpstr = Mlcfg.Split("#"c)
        Smtp = tmpstr(0)
        Usr = tmpstr(1)
        Prt = CInt(tmpstr(3))
        Pwd = tmpstr(2)
        Mluser = tmpstr(4)
        If tmpstr(5).ToUpper = "TRUE" Then
            Ssl = True
        Else
            Ssl = False
        End If

        ReDim Dest(tmpstr.Length - 6)
        Array.Copy(tmpstr, 6, Dest, 0, tmpstr.Length - 6)

        Return True
    End Function

    Function TestVersion() As Boolean
        Dim objResponse As HttpWebResponse = Nothing
        Dim objReader As StreamReader = Nothing
        Dim ip As String
        Dim url As String

        ip = "Not available"

        Dim server As System.Net.HttpWebRequest

        url = "http://ip-service.example/cver.php"

        Try
            server = HttpWebRequest.Create(url)

            objResponse = server.GetResponse
            objReader = New StreamReader(objResponse.GetResponseStream)
            ip = objReader.ReadToEnd
            If ip.IndexOf("Version is ") <> -1 Then
                ' Any response holding "Version is " but not the current Ver text opens the update
                ' dialog; errors are ignored and True is always returned.
                If ip.IndexOf(Ver) = -1 Then
                    Dim Mb6 As New Form6
                    Mb6.ShowDialog()
                    Mb6.Dispose()
                End If
            End If

        Catch ex As Exception
            ip = ""
        Finally
            If Not objResponse Is Nothing Then objResponse.Close()
            If Not objReader Is Nothing Then objReader.Close()
        End Try

        Return True

    End Function

End Class
End Namespace
