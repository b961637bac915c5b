' Account fields that match the GET Account but lack CreationDate, Affectable and BusinessSegment.
' FiscalAccountId is a String here.
Namespace Models.CloudAccounting.POST
Public Class Account
    Public Property Id As String
    Public Property AccountingNature As String
    Public Property AccountType As String
    Public Property Code As String
    Public Property ReportLevel As String
    Public Property Currency As String
    Public Property Name As String
    Public Property CashFlow As Boolean
    Public Property ParentId As String
    Public Property FiscalAccountId As String
    Public Property Status As String
End Class
End Namespace
