''' <summary>
''' JSON shapes for activation: a signed envelope holding Base64 payload and signature text, and the
''' grant decoded from that payload.
''' </summary>
Friend NotInheritable Class SignedActivation
    Public Property Payload As String = ""
    Public Property Signature As String = ""
End Class

Friend NotInheritable Class SubscriptionGrant
    Public Property Tier As Integer
    Public Property Product As String = ""
    Public Property DeviceId As String = ""
    Public Property MachineId As String = ""
    ''' <summary>
    ''' The empty default means a missing list selects the single-device check.
    ''' </summary>
    Public Property AccountIds As String() = Array.Empty(Of String)()
    Public Property ExpiresUtc As DateTimeOffset
End Class
