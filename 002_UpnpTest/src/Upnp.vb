' Wraps the Windows UPnP COM libraries to find devices on the network and to manage the router's
' static port mappings. IsAvailable starts an asynchronous search, and the finder calls back into
' myUPnPDeviceFinderCallback. Its events update the device count, the gateway description and the
' list of other devices, and FinRec fires when the search completes. Each rule method opens a
' fresh UPnPNATClass, and listing reports rules one at a time through Rfound instead of returning
' them.
Option Strict On
Option Explicit On

Imports NATUPNPLib
Imports UPNPLib
Imports System.net
Imports System.Runtime.InteropServices

Public Delegate Sub EndSearch()
Public Delegate Sub m_Rfound (S As String)

Public Class Upnp

Public Event FinRec As EndSearch

Public Event Rfound As m_Rfound
    
    Public WithEvents myDeviceFinderCallback As New myUPnPDeviceFinderCallback   
	private m_found As Integer=0
	private m_Device As String
    Private Devices As UPnPDeviceFinderClass=Nothing
    Private Rls(10) As String
	Private m_Lst As New List(Of string)
	
    ReadOnly Property DevFound As Integer
		Get
			Return m_found
		End Get
	End Property
	
	ReadOnly Property DevName As String
	Get
		Return m_Device
	End Get
	End Property
	ReadOnly Property OtherList As List(Of String)
		GEt
			Return M_Lst
		End Get
	End Property
		
    Function IsAvailable As Boolean
        Dim upnp_Ok As String
        upnp_Ok=My.Computer.Info.OSFullName
        ' Only an exact match on this text skips the search; any other OS name goes on to it.
        If (upnp_Ok="WINDOWS2000") Then
        	return false
        End If
        Devices = New UPnPDeviceFinderClass    
        
        Dim lFindData As Integer
		' True means only that the search started; results and completion come later through the
		' callback object's events.
		lFindData = Devices.CreateAsyncFind("upnp:rootdevice", 0, Me.myDeviceFinderCallback)
		Devices.StartAsyncFind(lFindData)
		return true
    End Function
    Private Sub myDeviceFinderCallback_DeviceFound(lFindData As Integer, pDevice As UPNPLib.IUPnPDevice) Handles myDeviceFinderCallback.DeviceFound
    ' Counts every device found, gateway or not; when several gateways answer, the last one's
    ' description stays in m_Device.
    m_found=m_found+1
	If pDevice.Description="DSL Internet Gateway Device" Or pDevice.Type.Contains("InternetGatewayDevice") Then	
		m_Device=(pDevice.Description + vbCrLf + pDevice.ManufacturerName + vbCrLf + pDevice.ModelName + vbcrlf + pDevice.SerialNumber) 		
	Else		
	m_Lst.Add(pDevice.Description+","+pDevice.ManufacturerName)	
   	End If
   	End Sub

    Private Sub myDeviceFinderCallback_SearchOperationCompleted(lFindData As Integer) Handles myDeviceFinderCallback.SearchOperationCompleted
    RaiseEvent FinRec 
    End Sub
    
Function RemoveRules (Prt As Integer,Mde As String) As Boolean
Dim PortMapping As IStaticPortMappingCollection	
' The protocol arrives with a leading space from MainForm's hyphen split, e.g. " TCP" becomes
' "TCP".
mde=mde.Trim(" "c) 
Dim autoClass As New UPnPNATClass()	
PortMapping = autoClass.StaticPortMappingCollection
	
Try
	PortMapping.Remove(Prt,Mde)
Catch Ex As Exception
	MsgBox("Can't remove specified rules..." & VbCrLf & Ex.Message,MsgBoxStyle.Critical,"Error")
	return False
End Try	
return True
End Function
Function GetRulesCount As String
Dim autoClass As New UPnPNATClass()	
Dim PortMapping As IStaticPortMappingCollection
Dim Txt As String
PortMapping = autoClass.StaticPortMappingCollection
Try
	Txt = PortMapping.Count.ToString
Catch Ex As Exception
	Txt="0"
End Try
Return Txt
End Function
Function GetRuleS As Boolean
	Dim autoClass As New UPnPNATClass()	

	Dim PortMapping As IStaticPortMappingCollection
	Dim cntTmp As Integer
	Dim Rule As IStaticPortMapping
	Dim Txt As String
	PortMapping = autoClass.StaticPortMappingCollection
	Try
		cntTmp = PortMapping.Count			
	Catch Ex As Exception
		cntTmp = 0			
	End Try	

	' A count that can't be read is treated as zero, so the caller sees False, the same as for an
	' empty table.
	If cntTmp = 0 Then		
		Return False
	Else	
		' An error while enumerating silently skips the remaining rules but still returns True.
		Try
			For Each Rule In PortMapping				
				' Builds "Description - ExternalIP - ExternalPort - InternalClient - InternalPort
				' - Protocol"; MainForm parses this order back from the end to remove a rule.
				Txt=Rule.Description & " - " & Rule.ExternalIPAddress.ToString & " - " & Rule.ExternalPort.ToString & " - " & _
			    Rule.InternalClient.ToString & " - " & Rule.InternalPort.ToString & " - " & Rule.Protocol			   
			RaiseEvent Rfound(Txt)
			Next
		
		Catch Ex As Exception
		End Try
	End If

	Return True		
End Function
Function GetLst As Boolean
	Dim i As Integer=0
	Do 
		' Unset slots hold Nothing, which VB compares as equal to "", so they end the walk; at
		' most indices 0 to 9 are read.
		If Rls(i)="" Then Exit Do
		RaiseEvent Rfound(Rls(i))
		i=i+1
	Loop While i <10
	return True
End Function

	
Function Addrules(Mde As String,Prt As Integer,Appli As String) As Boolean
Dim autoClass As New UPnPNATClass()	
Dim PortMapping As IStaticPortMappingCollection
PortMapping = autoClass.StaticPortMappingCollection		
Try		
 
 	' Maps the same port number externally and internally to this machine's IPv4 address, enabled,
 	' with Appli as description.
 	PortMapping.Add(Prt, Mde, Prt, GetPrivateIP , True,Appli) 
 		
	Catch Ex As Exception 		
		
	MsgBox ("Unable to add rule...",MsgBoxStyle.Critical,"Error")
	Return False
	End Try	
	Return True

End Function
Private Function WinFirewall As Boolean
	
End Function
	Function GetPrivateIP As String
		Dim Adrs As String=""
		Dim Adrs2 As IPAddress()
		' Keeps the last IPv4 address in the host's list, so with two IPv4 entries the second is
		' returned; with none, an empty string.
		Adrs2 = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName)   
		For Each Adrs2r As IPAddress In Adrs2
            If (Adrs2r.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
               Adrs = Adrs2r.ToString()                   
            End If
        Next
		Return Adrs
	End Function


End Class

''' <summary>
''' Receives the finder's COM callbacks and re-raises them as .NET events; each function ends
''' without a Return, so it gives 0, which PreserveSig passes back as success.
''' </summary>
Public Class myUPnPDeviceFinderCallback
	Implements IUPnPDeviceFinderCallback
	Public Event DeviceFound(ByVal lFindData as Integer,ByVal pDevice As IUPnPDevice)
	Public Event DeviceLost(ByVal lFindData as Integer,ByVal bstrUDN As String)
	Public Event SearchOperationCompleted(ByVal lFindData as Integer)
	
		Function DeviceAdded(lFindData As Integer, pDevice As UPNPLib.IUPnPDevice) As Integer Implements IUPnPDeviceFinderCallback.DeviceAdded
		
		RaiseEvent DeviceFound(lFindData, pDevice)
		
	End Function

	Function DeviceRemoved(lFindData As Integer, bstrUDN As String) As Integer Implements IUPnPDeviceFinderCallback.DeviceRemoved
		RaiseEvent DeviceLost(lFindData, bstrUDN)
	End Function
	
	
	Function SearchComplete(lFindData As Integer) As Integer Implements IUPnPDeviceFinderCallback.SearchComplete
		RaiseEvent SearchOperationCompleted(lFindData)
	End Function
End Class
Public Class UPnPDeviceListItemWrapper
  Public UPnPDevice As UPnPDevice = Nothing
  
  Public Sub New(UPnPDevice as UPnPDevice)
    Me.UPnPDevice = New UPnPDeviceClass
  End Sub
 
  Public Overrides Function ToString() As String
    If Not Me.UPnPDevice Is Nothing Then 
      Return Me.UPnPDevice.FriendlyName
  
 Else 
       Return "Not Set!"    
 End If
  End Function
End Class

''' <summary>
''' Declares the finder's callback interface by its fixed COM identity so the class above can be
''' handed to CreateAsyncFind; PreserveSig makes the Integer results raw status codes.
''' </summary>
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComVisible(True), Guid("415A984A-88B3-49F3-92AF-0508BEDF0D6C")> _
Friend Interface IUPnPDeviceFinderCallback
	<PreserveSig()> _
	Function DeviceAdded(lFindData As Integer, pDevice As UPNPLib.IUPnPDevice) As Integer
	<PreserveSig()> _
	Function DeviceRemoved(lFindData As Integer, bstrUDN As String) As Integer
	<PreserveSig()> _
	Function SearchComplete(lFindData As Integer) As Integer
End Interface
