' Account model with every field of the POST Account, plus a creation date, an Affectable flag and
' a nested BusinessSegment.
Namespace Models.CloudAccounting.GET
Public Class Account
    Public Property ID As String
    Public Property AccountingNature As String
    Public Property AccountType As String
    Public Property Code As String
    Public Property Name As String
    Public Property Currency As String
    Public Property CreationDate As Date
    Public Property ParentId As String
    ''' <summary>
    ''' This is typed as Object here, unlike the String in the POST Account model.
    ''' </summary>
    Public Property FiscalAccountId As Object
    Public Property ReportLevel As String
    Public Property Affectable As Boolean
    Public Property CashFlow As Boolean
    Public Property Status As String
    Public Property BusinessSegment As BusinessSegment


End Class
End Namespace
