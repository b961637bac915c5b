' Stand-in for the desktop ERP's COM server XengineLib.clsMain, found by CreateObject through its
' ProgId. It keeps the session values the SDK sets and reads, looks values up and writes through
' its DataLayer, and records the postings (costing, stock) whose logic lives in the ERP.
' DecryptString returns the text as given: the ERP's cipher is not known here, so values are
' stored in plain text where this stand-in is used.
Imports System.Runtime.InteropServices

Namespace XengineLib

    <ProgId("XengineLib.clsMain")>
    Public Class clsMain
        Public ReadOnly Property DataLayer As New clsDataLayer()
        Public ReadOnly Property clsConst As New clsConst()
        Public Property OwnedBusinessEntityID As Long
        Public Property UserID As Long
        Public Property ComercialDLL_Token As String
        Public Property ComercialDLL_TokenRFC As String
        ''' <summary>Postings asked of the engine, e.g. "AffectStock 12".</summary>
        Public ReadOnly Property Postings As New List(Of String)

        Public Function DecryptString(text As String) As String
            Return text
        End Function

        Public Function getValue(value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then Return 0
            Return value
        End Function

        Public Function DLookup(field As String, table As String, where As String) As Object
            Return DataLayer.dlookup(field, table, where)
        End Function

        Public Function DlookupValue(field As String, table As String, where As String) As Double
            Return Convert.ToDouble(getValue(DLookup(field, table, where)))
        End Function

        Public Function GetModuleParameter(moduleId As Long, key As String) As String
            Dim value = DataLayer.Scalar("SELECT [Value] FROM engModuleParameter WHERE ModuleID = @p0 AND ParameterKey = @p1", moduleId, key)
            Return If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
        End Function

        Public Sub SaveDefaultValue(key As String, value As Object)
            If DataLayer.ExecuteNonQuery("UPDATE engParameter SET [Value] = @p1 WHERE [Key] = @p0", key, CStr(value)) = 0 Then
                DataLayer.ExecuteNonQuery("INSERT INTO engParameter ([Key], [Value]) VALUES (@p0, @p1)", key, CStr(value))
            End If
        End Sub

        Public Function TableExists(table As String) As Boolean
            Try
                DataLayer.ExecuteNonQuery("SELECT * FROM " & table & " WHERE 1 = 0")
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function CalcularCostos(documentId As Long) As Boolean
            Postings.Add("CalcularCostos " & documentId)
            Return True
        End Function

        Public Function AffectStock(documentId As Long) As Boolean
            Postings.Add("AffectStock " & documentId)
            Return True
        End Function

        Public Sub TriggerAnalytics(page As String)
            Postings.Add("TriggerAnalytics " & page)
        End Sub
    End Class

    Public Class clsConst
        Public ReadOnly Property DBEngines As New DBEngines()
    End Class

    Public Class DBEngines
        Public ReadOnly Property ACCESS As Integer = 1
        Public ReadOnly Property MSSQL As Integer = 2
    End Class

End Namespace
