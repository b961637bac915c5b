' Error-response data: status, title, detail, trace ID and a list of error strings.
Namespace Models.CloudAccounting
Public Class BadRequest
    Public Property Status As String
    Public Property Title As String
    Public Property Detail As String
    Public Property TraceId As String
    Public Property Errors As List(Of String)
End Class
End Namespace
