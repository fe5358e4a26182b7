''' <summary>Last-known login status saved for log-in restoration.</summary>
Friend NotInheritable Class SavedLoginState
    ''' <summary>
    ''' The default state is logged out, so a new or blank state restores no cookies.
    ''' </summary>
    Public Property LoggedOut As Boolean = True
    ''' <summary>DPAPI-protected publisher session cookies.</summary>
    Public Property ProtectedCookies As String = ""
End Class

''' <summary>Serializable subset of a login cookie.</summary>
Friend NotInheritable Class SavedLoginCookie
    Public Property Name As String
    Public Property Value As String
    Public Property Domain As String
    Public Property Path As String
    Public Property Expires As DateTime
    Public Property IsSession As Boolean
    Public Property HttpOnly As Boolean
    Public Property Secure As Boolean
    Public Property SameSite As Integer
End Class
