' Event arguments carrying an authorization code together with an owned business entity ID.
Namespace Models.CloudAccounting
Public Class AuthorizationCodeArgs
    Inherits EventArgs
    Public Property OwnedBusinessEntityID As Long
    Public Property Code As String
End Class
End Namespace
