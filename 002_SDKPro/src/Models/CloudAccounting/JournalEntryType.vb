' Journal entry type identified by ID, code and name, with a list of its fiscal years.
Namespace Models.CloudAccounting
Public Class JournalEntryType
    Public Property Id As String
    Public Property Code As String
    Public Property Name As String
    Public Property FiscalYears As List(Of FiscalYear)
End Class
End Namespace
