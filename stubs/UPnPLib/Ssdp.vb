' Stand-in for the SSDP and SOAP plumbing behind the Windows UPnP COM libraries (UPNPLib and
' NATUPNPLib), which can't be had here: a search on the interface of this PC's address, and the
' description and control requests that follow it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq

Friend Module Ssdp
    ''' <summary>The LOCATION of each device that answers an M-SEARCH for SearchType within Seconds.</summary>
    Function Search(SearchType As String, Seconds As Double, Optional FirstOnly As Boolean = False) As List(Of String)
        Dim Found As New List(Of String), Local As IPAddress = IPAddress.Loopback
        For Each Adr As IPAddress In Dns.GetHostAddresses(Dns.GetHostName)
            If Adr.AddressFamily = AddressFamily.InterNetwork Then Local = Adr
        Next
        Using Udp As New UdpClient(New IPEndPoint(Local, 0))
            Udp.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastInterface, Local.GetAddressBytes)
            Dim Req As Byte() = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1" & vbCrLf & "HOST: 239.255.255.250:1900" & vbCrLf &
                "MAN: ""ssdp:discover""" & vbCrLf & "MX: 1" & vbCrLf & "ST: " & SearchType & vbCrLf & vbCrLf)
            Dim Until As Date = Now.AddSeconds(Seconds), Resend As Date = Now, From As IPEndPoint = Nothing
            Do While Now < Until AndAlso Not (FirstOnly AndAlso Found.Count > 0)
                ' SSDP runs over UDP, so the search is sent again each second until the time is up.
                If Now >= Resend Then
                    Udp.Send(Req, Req.Length, New IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900))
                    Resend = Now.AddSeconds(1)
                End If
                Udp.Client.ReceiveTimeout = Math.Max(1, CInt(Math.Min((Until - Now).TotalMilliseconds, (Resend - Now).TotalMilliseconds)))
                Try
                    For Each Line As String In Encoding.ASCII.GetString(Udp.Receive(From)).Split(ControlChars.Lf)
                        If Line.ToUpper.StartsWith("LOCATION:") AndAlso Not Found.Contains(Line.Substring(9).Trim) Then Found.Add(Line.Substring(9).Trim)
                    Next
                Catch ex As SocketException
                End Try
            Loop
        End Using
        Return Found
    End Function

    Function Fetch(Url As String) As XElement
        Using Web As New WebClient
            Return XElement.Parse(Web.DownloadString(Url))
        End Using
    End Function

    ''' <summary>The first descendant element with this local name, or Nothing.</summary>
    Function Child(Parent As XElement, Name As String) As XElement
        Return Parent.Descendants.FirstOrDefault(Function(E) E.Name.LocalName = Name)
    End Function

    Function Value(Parent As XElement, Name As String) As String
        Dim E As XElement = Child(Parent, Name)
        Return If(E Is Nothing, "", E.Value)
    End Function

    ''' <summary>Calls a SOAP action; returns the response's elements, throws with the UPnP error on a fault.</summary>
    Function Soap(ControlUrl As String, Service As String, Action As String, ParamArray Args() As String) As XElement
        Dim Body As New StringBuilder("<?xml version=""1.0""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><s:Body>")
        Body.Append("<u:" & Action & " xmlns:u=""" & Service & """>")
        For I As Integer = 0 To Args.Length - 1 Step 2
            Body.Append("<" & Args(I) & ">" & Global.System.Security.SecurityElement.Escape(Args(I + 1)) & "</" & Args(I) & ">")
        Next
        Body.Append("</u:" & Action & "></s:Body></s:Envelope>")
        Using Web As New WebClient
            Web.Headers.Add("Content-Type", "text/xml; charset=""utf-8""")
            Web.Headers.Add("SOAPAction", """" & Service & "#" & Action & """")
            Try
                Return XElement.Parse(Web.UploadString(ControlUrl, Body.ToString))
            Catch ex As WebException When ex.Response IsNot Nothing
                Dim Fault As XElement = XElement.Parse(New IO.StreamReader(ex.Response.GetResponseStream).ReadToEnd)
                Throw New Runtime.InteropServices.COMException(Value(Fault, "errorCode") & " " & Value(Fault, "errorDescription"))
            End Try
        End Using
    End Function
End Module
