Namespace CasterConnection
''' <summary>
''' Handler signature that carries only the sender, so any details must be read from the sender
''' itself.
''' </summary>
Public Delegate Sub Connloose(ByVal Sender As Object)
End Namespace
