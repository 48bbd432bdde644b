' Stand-in for the Windows NAT port-mapping API (COM library NATUPNPLib): only the members the
' program calls, doing the work for real through the gateway's WANIPConnection SOAP actions.
Imports System.Xml.Linq

Namespace NATUPNPLib
    ''' <summary>
    ''' StaticPortMappingCollection searches SSDP for a WANIPConnection service for up to 3 seconds
    ''' and uses the first LOCATION that answers. It finds that service's controlURL in the
    ''' description and builds Mappings from it. Mappings reads the external address, then asks for
    ''' entries by index until the gateway's fault comes back as a COMException. Add and Remove send
    ''' their SOAP action first and only then change the local list.
    ''' </summary>
    Public Interface IStaticPortMapping
        ReadOnly Property ExternalIPAddress As String
        ReadOnly Property ExternalPort As Integer
        ReadOnly Property InternalPort As Integer
        ReadOnly Property Protocol As String
        ReadOnly Property InternalClient As String
        ReadOnly Property Description As String
    End Interface

    ''' <summary>
    ''' Only Count, Add, Remove and enumeration are here; the Windows interface also has an Item
    ''' property, which looks up a mapping by external port and protocol.
    ''' </summary>
    Public Interface IStaticPortMappingCollection
        Inherits IEnumerable
        ReadOnly Property Count As Integer
        Function Add(lExternalPort As Integer, bstrProtocol As String, lInternalPort As Integer, bstrInternalClient As String, bEnabled As Boolean, bstrDescription As String) As IStaticPortMapping
        Sub Remove(lExternalPort As Integer, bstrProtocol As String)
    End Interface

    Public Class UPnPNATClass
        Const WanIp As String = "urn:schemas-upnp-org:service:WANIPConnection:1"

        ''' <summary>The gateway's mappings, or Nothing when no gateway answers.</summary>
        Public ReadOnly Property StaticPortMappingCollection As IStaticPortMappingCollection
            Get
                Dim Found As List(Of String) = Ssdp.Search(WanIp, 3, True)
                If Found.Count = 0 Then Return Nothing
                Dim Service As XElement = Ssdp.Fetch(Found(0)).Descendants.First(Function(E) E.Name.LocalName = "service" AndAlso Ssdp.Value(E, "serviceType") = WanIp)
                Return New Mappings(New Uri(New Uri(Found(0)), Ssdp.Value(Service, "controlURL")).ToString)
            End Get
        End Property

        Private Class Mapping
            Implements IStaticPortMapping
            Public Property ExternalIPAddress As String Implements IStaticPortMapping.ExternalIPAddress
            Public Property ExternalPort As Integer Implements IStaticPortMapping.ExternalPort
            Public Property InternalPort As Integer Implements IStaticPortMapping.InternalPort
            Public Property Protocol As String Implements IStaticPortMapping.Protocol
            Public Property InternalClient As String Implements IStaticPortMapping.InternalClient
            Public Property Description As String Implements IStaticPortMapping.Description
        End Class

        Private Class Mappings
            Implements IStaticPortMappingCollection
            ReadOnly Control As String, External As String
            ReadOnly List As New List(Of IStaticPortMapping)

            Sub New(ControlUrl As String)
                Control = ControlUrl
                External = Ssdp.Value(Ssdp.Soap(Control, WanIp, "GetExternalIPAddress"), "NewExternalIPAddress")
                Try
                    Do
                        Dim Entry As XElement = Ssdp.Soap(Control, WanIp, "GetGenericPortMappingEntry", "NewPortMappingIndex", List.Count.ToString)
                        List.Add(New Mapping With {.ExternalIPAddress = External, .ExternalPort = CInt(Ssdp.Value(Entry, "NewExternalPort")),
                            .Protocol = Ssdp.Value(Entry, "NewProtocol"), .InternalPort = CInt(Ssdp.Value(Entry, "NewInternalPort")),
                            .InternalClient = Ssdp.Value(Entry, "NewInternalClient"), .Description = Ssdp.Value(Entry, "NewPortMappingDescription")})
                    Loop
                Catch ex As Runtime.InteropServices.COMException
                End Try
            End Sub

            Public ReadOnly Property Count As Integer Implements IStaticPortMappingCollection.Count
                Get
                    Return List.Count
                End Get
            End Property

            Public Function Add(lExternalPort As Integer, bstrProtocol As String, lInternalPort As Integer, bstrInternalClient As String, bEnabled As Boolean, bstrDescription As String) As IStaticPortMapping Implements IStaticPortMappingCollection.Add
                Ssdp.Soap(Control, WanIp, "AddPortMapping", "NewRemoteHost", "", "NewExternalPort", lExternalPort.ToString, "NewProtocol", bstrProtocol,
                          "NewInternalPort", lInternalPort.ToString, "NewInternalClient", bstrInternalClient, "NewEnabled", If(bEnabled, "1", "0"),
                          "NewPortMappingDescription", bstrDescription, "NewLeaseDuration", "0")
                Dim Added As New Mapping With {.ExternalIPAddress = External, .ExternalPort = lExternalPort, .Protocol = bstrProtocol,
                    .InternalPort = lInternalPort, .InternalClient = bstrInternalClient, .Description = bstrDescription}
                List.Add(Added)
                Return Added
            End Function

            Public Sub Remove(lExternalPort As Integer, bstrProtocol As String) Implements IStaticPortMappingCollection.Remove
                Ssdp.Soap(Control, WanIp, "DeletePortMapping", "NewRemoteHost", "", "NewExternalPort", lExternalPort.ToString, "NewProtocol", bstrProtocol)
                List.RemoveAll(Function(M) M.ExternalPort = lExternalPort AndAlso M.Protocol = bstrProtocol)
            End Sub

            Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                Return List.GetEnumerator
            End Function
        End Class
    End Class
End Namespace
