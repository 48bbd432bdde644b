' Stand-in for a home router: an Internet Gateway Device on this machine's address that answers
' SSDP searches and the WANIPConnection SOAP actions (GetExternalIPAddress,
' GetGenericPortMappingEntry, AddPortMapping, DeletePortMapping) from an in-memory list of port
' mappings, and advertises one other root device (a media server).
' Usage: Router <address> <http port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' Serves two kinds of request on one loop: a GET returns the device description named by the path,
''' and a POST runs the SOAP action from its SOAPAction header. A background thread answers SSDP
''' searches at the same time. The mapping list is shared between requests, and all of its reads and
''' writes happen inside SyncLock Mappings. A UPnPError thrown by Control is sent back as a SOAP
''' fault with HTTP status 500.
''' </summary>
Module Router
    Const WanIp As String = "urn:schemas-upnp-org:service:WANIPConnection:1"
    Dim Address, Base As String
    ReadOnly Mappings As New List(Of Dictionary(Of String, String))
    ReadOnly Devices As New Dictionary(Of String, String) From {
        {"igd.xml", "urn:schemas-upnp-org:device:InternetGatewayDevice:1"},
        {"other.xml", "urn:schemas-upnp-org:device:MediaServer:1"}}

    Sub Main(args As String())
        Address = args(0)
        Base = "http://" & Address & ":" & args(1) & "/"
        Dim Web As New HttpListener
        Web.Prefixes.Add(Base)
        Web.Start()
        Dim Ssdp As New Thread(AddressOf AnswerSearches)
        Ssdp.IsBackground = True
        Ssdp.Start()
        Console.WriteLine("listening")
        Do
            Dim Ctx As HttpListenerContext = Web.GetContext()
            Dim Status As Integer = 200, Text As String
            Try
                Text = If(Ctx.Request.HttpMethod = "POST", Control(Ctx.Request), Describe(Ctx.Request.Url.AbsolutePath.TrimStart("/"c)))
            Catch ex As UPnPError
                Status = 500
                Text = Envelope("<s:Fault><faultcode>s:Client</faultcode><faultstring>UPnPError</faultstring><detail><UPnPError xmlns=""urn:schemas-upnp-org:control-1-0""><errorCode>" &
                    ex.Code & "</errorCode><errorDescription>" & ex.Message & "</errorDescription></UPnPError></detail></s:Fault>")
            End Try
            Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Text)
            Ctx.Response.StatusCode = Status
            Ctx.Response.ContentType = "text/xml"
            Ctx.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Ctx.Response.Close()
        Loop
    End Sub

    Private Sub AnswerSearches()
        Dim Udp As New UdpClient()
        Udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        Udp.Client.Bind(New IPEndPoint(IPAddress.Any, 1900))
        Udp.JoinMulticastGroup(IPAddress.Parse("239.255.255.250"), IPAddress.Parse(Address))
        Do
            Dim From As IPEndPoint = Nothing
            Dim Req As String = Encoding.ASCII.GetString(Udp.Receive(From))
            If Not Req.StartsWith("M-SEARCH") Then Continue Do
            Dim St As String = Req.Split(ControlChars.Lf).First(Function(L) L.ToUpper.StartsWith("ST:")).Substring(3).Trim
            For Each Dev As KeyValuePair(Of String, String) In Devices
                If St = "ssdp:all" OrElse St = "upnp:rootdevice" OrElse St = Dev.Value OrElse (St = WanIp AndAlso Dev.Key = "igd.xml") Then
                    Dim Answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "CACHE-CONTROL: max-age=1800" & vbCrLf & "EXT:" & vbCrLf &
                        "LOCATION: " & Base & Dev.Key & vbCrLf & "SERVER: Router stand-in UPnP/1.0" & vbCrLf & "ST: " & St & vbCrLf &
                        "USN: uuid:" & Dev.Key & "::" & St & vbCrLf & vbCrLf)
                    Udp.Send(Answer, Answer.Length, From)
                End If
            Next
        Loop
    End Sub

    Private Function Describe(Name As String) As String
        Dim Device As String = "<deviceType>" & Devices(Name) & "</deviceType><friendlyName>" & Name & "</friendlyName><manufacturer>Stand-in</manufacturer>"
        If Name = "igd.xml" Then
            Device &= "<modelDescription>Loopback Internet Gateway Device</modelDescription><modelName>Router stand-in</modelName><serialNumber>SN-LO-1</serialNumber>" &
                "<deviceList><device><deviceType>urn:schemas-upnp-org:device:WANDevice:1</deviceType><deviceList><device>" &
                "<deviceType>urn:schemas-upnp-org:device:WANConnectionDevice:1</deviceType><serviceList><service><serviceType>" & WanIp &
                "</serviceType><controlURL>/ctl</controlURL></service></serviceList></device></deviceList></device></deviceList>"
        Else
            Device &= "<modelDescription>Media server</modelDescription><modelName>Media stand-in</modelName><serialNumber>SN-LO-2</serialNumber>"
        End If
        Return "<?xml version=""1.0""?><root xmlns=""urn:schemas-upnp-org:device-1-0""><device>" & Device & "</device></root>"
    End Function

    Private Function Control(Request As HttpListenerRequest) As String
        Dim Action As String = Request.Headers("SOAPAction").Trim(""""c).Split("#"c)(1)
        Dim Args As New Dictionary(Of String, String)
        For Each E As XElement In XElement.Parse(New StreamReader(Request.InputStream).ReadToEnd).Descendants.Where(Function(X) X.Name.LocalName = Action).Elements
            Args(E.Name.LocalName) = E.Value
        Next
        Dim Out As New Dictionary(Of String, String)
        SyncLock Mappings
            Dim Index As Integer = Mappings.FindIndex(Function(M) Args.ContainsKey("NewExternalPort") AndAlso M("NewExternalPort") = Args("NewExternalPort") AndAlso M("NewProtocol") = Args("NewProtocol"))
            Select Case Action
                Case "GetExternalIPAddress"
                    Out("NewExternalIPAddress") = Address
                Case "GetGenericPortMappingEntry"
                    Dim I As Integer = CInt(Args("NewPortMappingIndex"))
                    If I >= Mappings.Count Then Throw New UPnPError(713, "SpecifiedArrayIndexInvalid")
                    Out = Mappings(I)
                Case "AddPortMapping"
                    ' Here AddPortMapping replaces an entry on the same external port and protocol
                    ' whatever its internal client is; a gateway that follows the UPnP IGD rules
                    ' instead answers 718 ConflictInMappingEntry when that entry belongs to
                    ' another client.
                    If Index >= 0 Then Mappings.RemoveAt(Index)
                    Mappings.Add(Args)
                Case "DeletePortMapping"
                    If Index < 0 Then Throw New UPnPError(714, "NoSuchEntryInArray")
                    Mappings.RemoveAt(Index)
                Case Else
                    Throw New UPnPError(401, "Invalid Action")
            End Select
        End SyncLock
        Return Envelope("<u:" & Action & "Response xmlns:u=""" & WanIp & """>" & String.Concat(Out.Select(Function(P) "<" & P.Key & ">" & Global.System.Security.SecurityElement.Escape(P.Value) & "</" & P.Key & ">")) & "</u:" & Action & "Response>")
    End Function

    Private Function Envelope(Body As String) As String
        Return "<?xml version=""1.0""?><s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" s:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/""><s:Body>" & Body & "</s:Body></s:Envelope>"
    End Function

    Private Class UPnPError
        Inherits Exception
        Public ReadOnly Code As Integer
        Sub New(ErrorCode As Integer, Description As String)
            MyBase.New(Description)
            Code = ErrorCode
        End Sub
    End Class
End Module
