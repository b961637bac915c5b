' Segment identifier, name and code nested inside a GET Account.
Namespace Models.CloudAccounting.GET
Public Class BusinessSegment
    Public Property Id As String
    Public Property Name As String
    Public Property Code As String
End Class
End Namespace
