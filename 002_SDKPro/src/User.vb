''' <summary>
''' Holds a user's IDs, name and password, with the password typed as a Long.
''' </summary>
Public Class User

    Public Property UserID As Long
    Public Property ContactID As Long
    Public Property UserGroupID As Long
    Public Property UserName As String
    Public Property UserPassword As Long

End Class
