' Plain data holder for one address of a business entity, with no validation in any property.
Namespace Models.Pro
Public Class Address

    Public Property BusinessEntityID As Long
    Public Property Street As String
    Public Property ExtNumber As Integer
    Public Property IntNumber As Integer
    Public Property Colony As String
    ''' <summary>
    ''' A String keeps leading zeros that an Integer would drop.
    ''' </summary>
    Public Property ZipCode As String
    Public Property AddressTypeID As Integer
    Public Property IsMainAddress As Boolean
    Public Property PhoneNumber As String
    Public Property WebPage As String
    Public Property Email As String

End Class
End Namespace
