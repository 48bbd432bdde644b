''' <summary>
''' Define DirectIP delegates
''' </summary>
Namespace DirectIP
''' <summary>
''' Handler signature passing the sender plus two strings, Cmd and Sfm, with no further data.
''' </summary>
Public Delegate Sub ArriveData(ByVal sender As Object, ByVal Cmd As String, ByVal Sfm As String)
''' <summary>
''' Carries the client's IP address as text and an integer, ConOpen.
''' </summary>
Public Delegate Sub NewConnection(ByVal sender As Object, ByVal ClientIP As String, ByVal ConOpen As Integer)
''' <summary>
''' Carries the updated client count and the lost client's name.
''' </summary>
Public Delegate Sub ClientLost(ByVal sender As Object, ByVal NewClientCount As Integer, ByVal ClienTName As String)
End Namespace
