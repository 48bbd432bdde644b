' Stand-in for the Windows UPnP device finder (COM library UPNPLib): only the members the
' program calls, doing the search for real through Ssdp.
Imports System.Threading
Imports System.Xml.Linq

Namespace UPNPLib
    ''' <summary>
    ''' CreateAsyncFind stores the search type and callback, and its index in Finds is the handle
    ''' that StartAsyncFind takes. The search runs on a background thread for 3 seconds and builds
    ''' each device from the first device element of the description at its LOCATION. A description
    ''' that can't be fetched is skipped. DeviceAdded and SearchComplete are called on the callback
    ''' by name, through the SynchronizationContext of the thread that started the find.
    ''' </summary>
    Public Interface IUPnPDevice
        ReadOnly Property Description As String
        ReadOnly Property Type As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property ManufacturerName As String
        ReadOnly Property ModelName As String
        ReadOnly Property SerialNumber As String
    End Interface

    Public Interface UPnPDevice
        Inherits IUPnPDevice
    End Interface

    ''' <summary>A root device, read from its description document.</summary>
    Public Class UPnPDeviceClass
        Implements UPnPDevice
        ReadOnly Xml As XElement

        Public Sub New()
            Xml = New XElement("device")
        End Sub

        Friend Sub New(Location As String)
            Xml = Ssdp.Child(Ssdp.Fetch(Location), "device")
        End Sub

        Public ReadOnly Property Description As String Implements IUPnPDevice.Description
            Get
                Return Ssdp.Value(Xml, "modelDescription")
            End Get
        End Property
        Public ReadOnly Property Type As String Implements IUPnPDevice.Type
            Get
                Return Ssdp.Value(Xml, "deviceType")
            End Get
        End Property
        Public ReadOnly Property FriendlyName As String Implements IUPnPDevice.FriendlyName
            Get
                Return Ssdp.Value(Xml, "friendlyName")
            End Get
        End Property
        Public ReadOnly Property ManufacturerName As String Implements IUPnPDevice.ManufacturerName
            Get
                Return Ssdp.Value(Xml, "manufacturer")
            End Get
        End Property
        Public ReadOnly Property ModelName As String Implements IUPnPDevice.ModelName
            Get
                Return Ssdp.Value(Xml, "modelName")
            End Get
        End Property
        Public ReadOnly Property SerialNumber As String Implements IUPnPDevice.SerialNumber
            Get
                Return Ssdp.Value(Xml, "serialNumber")
            End Get
        End Property
    End Class

    Public Class UPnPDeviceFinderClass
        ReadOnly Finds As New List(Of Tuple(Of String, Object))

        Public Function CreateAsyncFind(bstrTypeURI As String, dwFlags As Integer, punkDeviceFinderCallback As Object) As Integer
            Finds.Add(Tuple.Create(bstrTypeURI, punkDeviceFinderCallback))
            Return Finds.Count - 1
        End Function

        ''' <summary>
        ''' Searches on a worker thread; DeviceAdded for each root device and SearchComplete at the end
        ''' reach the callback on the thread that started the search.
        ''' </summary>
        Public Sub StartAsyncFind(lFindData As Integer)
            Dim Find As Tuple(Of String, Object) = Finds(lFindData)
            Dim Starter As SynchronizationContext = If(SynchronizationContext.Current, New SynchronizationContext)
            Dim Worker As New Thread(
                Sub()
                    For Each Location As String In Ssdp.Search(Find.Item1, 3)
                        Try
                            Dim Device As IUPnPDevice = New UPnPDeviceClass(Location)
                            Starter.Send(Sub(S) CallByName(Find.Item2, "DeviceAdded", CallType.Method, lFindData, Device), Nothing)
                        Catch ex As Net.WebException
                        End Try
                    Next
                    Starter.Send(Sub(S) CallByName(Find.Item2, "SearchComplete", CallType.Method, lFindData), Nothing)
                End Sub)
            Worker.IsBackground = True
            Worker.Start()
        End Sub
    End Class
End Namespace
