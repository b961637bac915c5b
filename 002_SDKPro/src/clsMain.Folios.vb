' Works out the next document folio number and copies reference-combo rows from a model Access
' database into the current one. GetNextFolio picks an engDocumentFolio range by depot and series,
' reads that range's prefix and number bounds, and asks ObtenerUltimoFolio for the highest folio
' already used. It adds one, holds the result inside the bounds and applies the module's
' FolioFormat. The SQL is built per engine: DBEngine 1 gets Access syntax (IIF, Clng, Val) and
' other engines get SQL Server-style isnull and dbo.VAL. The copy routine tests a Jet connection
' first, can delete matching target rows, then inserts a field-by-field copy of each source row
' through K, raising eMessage.
Imports SDKPro.DTO
Imports Konnector.Connections
Imports Konnector

Partial Public Class clsMain
    Implements IDisposable

#Region "Events"

#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the largest numeric folio among non-deleted documents of the current business entity
    ''' and module. DocumentID is excluded so that a document being re-edited does not count its own
    ''' folio.
    ''' </summary>
    Public Function ObtenerUltimoFolio(moduleId As Long, DocumentID As Long, Optional DepotID As Long = 0, Optional FolioPrefix As String = "") As Double
        Dim strsqlfolio As String = String.Empty

        Dim utltimofolioEngine As Double = 0

        If Xengine.DataLayer.DBEngine <> 1 Then
            strsqlfolio = "SELECT isnull(MAX(dbo.VAL([Folio])),0) as LastFolio FROM docDocument WHERE DeletedOn IS NULL AND OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND DocumentID <> " & DocumentID
        Else
            strsqlfolio = "SELECT Max(IIF(Folio is null or Val(Folio)='',0,Clng(Folio))) as LastFolio FROM docDocument WHERE DeletedOn is Null AND OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND DocumentID <> " & DocumentID
        End If

        strsqlfolio &= " AND ModuleID=" & moduleId

        ' Scopes by series: a prefix keeps only that series, with quotes doubled so they can sit
        ' inside the literal. No prefix keeps only unprefixed documents, narrowed to the depot
        ' when DepotID is above zero.
        If FolioPrefix <> "" Then
            strsqlfolio &= " AND FolioPrefix = '" & FolioPrefix.Replace("'", "''") & "'"
        Else
            If DepotID > 0 Then
                strsqlfolio &= " AND (FolioPrefix is Null OR FolioPrefix='') AND DepotID=" & DepotID
            Else
                strsqlfolio &= " AND (FolioPrefix is Null OR FolioPrefix='') "
            End If


        End If


        Dim dtfolio As DataTable = K.GetDataTable(strsqlfolio)

        ' An aggregate query yields one row. If there is no table or no row, or MAX finds nothing
        ' and returns NULL, the result stays 0.
        If dtfolio IsNot Nothing AndAlso dtfolio.Rows.Count = 1 Then
            If IsDBNull(dtfolio.Rows(0)("LastFolio")) Then
                utltimofolioEngine = 0
            Else
                utltimofolioEngine = CDbl(dtfolio.Rows(0)("LastFolio"))
            End If

        End If

        Return utltimofolioEngine
    End Function

    ''' <summary>
    ''' Passes the filter text straight to K.GetCatalogList as the selection condition for Document
    ''' records.
    ''' </summary>
    Public Function ObtenerListaDocumentos(Filtros As String) As List(Of Document)
        Return K.GetCatalogList(Of Document)(Filtros)
    End Function

    ''' <summary>
    ''' Returns the Serie of the first engDocumentFolio row for this entity, module and depot, or an
    ''' empty string when no row matches. The default DepotID of 0 matches only rows stored with
    ''' depot 0.
    ''' </summary>
    Public Function GetFolioPrefix(ModuleID As Long, Optional DepotID As Long = 0) As String
        Dim dtfolio As DataTable = Nothing

        Dim sqlstr As String

        If Xengine.DataLayer.DBEngine <> 1 Then
            sqlstr = "SELECT case when [Serie] is Null then '' else [serie] end AS Prefix, DocNumberTo From engDocumentFolio "
            sqlstr &= "WHERE engDocumentFolio.OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND engDocumentFolio.ModuleID=" & ModuleID & " AND DepotID=" & DepotID
        Else
            sqlstr = "SELECT IIf(IsNull([Serie]),'',[serie]) AS Prefix, DocNumberTo From engDocumentFolio "
            sqlstr &= "WHERE engDocumentFolio.OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND engDocumentFolio.ModuleID=" & ModuleID & " AND DepotID=" & DepotID
        End If

        dtfolio = K.GetDataTable(sqlstr)

        If dtfolio.Rows.Count = 0 Then
            Return ""
        Else
            ' Concatenating with an empty string turns a DBNull value into an empty string before
            ' CStr.
            Return CStr(dtfolio.Rows(0)("Prefix") & "")
        End If

    End Function


    ''' <summary>
    ''' Lookups run from most to least specific: depot plus series, then depot alone, then series
    ''' alone. The first nonzero DocumentFolioID wins.
    ''' </summary>
    Public Function GetNextFolio(ModuleID As Long, FolioPrefix As String, DocumentID As Long, Optional DepotID As Long = 0) As String
        Dim folioFormat As String
        Dim ultimofolio
        Dim strbase As String = " OwnedBusinessEntityID=" & Xengine.OwnedBusinessEntityID & " AND ModuleID=" & ModuleID
        Dim strfilter As String
        Dim FolioPrefixFilter As String
        Dim DocNumberFrom As Long
        Dim DocNumberTo As Long


        Dim DocumentFolioID As Long
        If DepotID > 0 And FolioPrefix <> "" Then ' filter for DocmentfolioID
            strfilter = strbase & " AND DepotID=" & DepotID
            DocumentFolioID = Xengine.DlookupValue("DocumentFolioID", "engDocumentFolio", strfilter & " AND [Serie]='" & FolioPrefix.Replace("'", "''") & "'") & ""
        End If
        If DocumentFolioID = 0 Then
            If DepotID > 0 Then
                ' Reuses the depot filter already built in the first lookup when both depot and
                ' prefix were given.
                If strfilter = "" Then
                    strfilter = strbase & " AND DepotID=" & DepotID
                End If
                DocumentFolioID = Xengine.DlookupValue("DocumentFolioID", "engDocumentFolio", strfilter) & ""
            End If
            If DocumentFolioID = 0 Then
                If FolioPrefix <> "" Then
                    strfilter = strbase & " AND [Serie]='" & FolioPrefix.Replace("'", "''") & "'"
                    DocumentFolioID = Xengine.DlookupValue("DocumentFolioID", "engDocumentFolio", strfilter)
                End If
            End If
        End If

        'Search for FolioPrefix
        If DocumentFolioID > 0 Then
            ' When no range was found, FolioPrefixFilter stays Nothing and both bounds stay 0. The
            ' search then covers unprefixed documents, and the bounds checks below do nothing.
            Dim docfolios = K.GetDataTable("SELECT * FROM engDocumentFolio WHERE DocumentFolioID=" & DocumentFolioID)
            FolioPrefixFilter = docfolios.Rows(0)("Serie") & ""
            DocNumberFrom = Xengine.getValue(docfolios.Rows(0)("DocNumberFrom"))
            DocNumberTo = Xengine.getValue(docfolios.Rows(0)("DocNumberTo"))
        End If


        ' Worked example: the highest used folio is 57, so the candidate is 58. With a range of
        ' 100 to 500 it is raised to 100. With a range of 1 to 50 it is above 50, so eError is
        ' raised.
        ultimofolio = ObtenerUltimoFolio(ModuleID, DocumentID, DepotID, FolioPrefixFilter) + 1
        FolioPrefix = FolioPrefixFilter

        ' The lower bound applies even when DocNumberFrom is 0, since every candidate is at least
        ' 1.
        If ultimofolio < DocNumberFrom Then
            'El numero del folio no es >= DocNumberFrom, se usará el valor mínimo permitido
            ultimofolio = DocNumberFrom
        ElseIf ultimofolio > DocNumberTo And DocNumberTo > 0 Then
            ' A DocumentID of 0 means a new document, so the message says it cannot be created.
            ' Otherwise it reports the configured upper limit.
            If DocumentID = 0 Then
                RaiseEvent eError(New Exception("No es posible crear el documento, el folio a asignar es mayor que el definido en los parámetros del documento.") With {
                                    .Source = "SDKPro.GetNextFolio"})
            Else
                RaiseEvent eError(New Exception("El folio es más grande que el definido en parámetro para este módulo: " & DocNumberTo) With {
                                    .Source = "SDKPro.GetNextFolio"})
            End If
            ' Cleared so that an out-of-range number is not handed back to the caller.
            ultimofolio = ""
        End If


        ' Example: a FolioFormat of "00000" turns 58 into "00058".
        folioFormat = Xengine.GetModuleParameter(ModuleID, "FolioFormat")
        If folioFormat <> "" Then
            Return Format(ultimofolio, folioFormat)
        Else
            ' With no format set, the number is returned in its plain string form, such as "58".
            Return ultimofolio
        End If

    End Function

    ''' <summary>
    ''' Copia current registro engRefCombo de la Base modelo
    ''' </summary>
    ''' <param name="Filtros">Filtros para Copiar el registro</param>
    Public Sub CopiarEngRefComboDesdeBDModelo(Filtros As String, Optional DeleteFirst As Boolean = True, Optional ShowEventMessage As Boolean = True)
        ' The source is always ComercialSPModelo.mdb in the application folder. It is opened
        ' through the Jet 4.0 OLE DB provider only after the connection test succeeds.
        Dim KModelo As Konnector = Nothing
        Dim StrCnModelo As String
        Dim AppPath As String = ApplicationPath.ToString
        Dim BDModelo As String = AppPath & "\ComercialSPModelo.mdb"
        Dim dt As DataTable = Nothing


        StrCnModelo = $"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={BDModelo};Persist Security Info=False;"

        ' Procesar la cadena de conexión
        Dim TestConnectionModelo As Boolean = True
        Dim testcn As ITestConnection = SDKGetTestConnectionTypes.GetTestConnection(SDKSettings.DBEngine.ACCESS) 'IoC
        TestConnectionModelo = testcn.TestConnection(StrCnModelo)


        If TestConnectionModelo Then
            KModelo = New Konnector(New DBAccessConnection With {.ConnectionString = StrCnModelo})
            ' Deletes only when DeleteFirst is set and a filter exists, so an empty filter never
            ' clears the whole table. The same filter selects the source rows, so matching rows
            ' are replaced rather than duplicated.
            If DeleteFirst And Not String.IsNullOrEmpty(Filtros) Then
                K.ExecuteNonQuery("delete from engRefCombo where " & Filtros)
            End If
            Dim list = KModelo.GetCatalogList(Of RefCombo)(If(Filtros = "", "", Filtros))
            ' A list that is Nothing and an empty list both raise the same error, and nothing is
            ' inserted.
            If list Is Nothing Then
                RaiseEvent eError(New Exception("No hay registros para copiar") With {
                            .Source = "SDKProMigrations.CopiarRegistrosDesdeBDModelo"})
            ElseIf list.Count = 0 Then
                RaiseEvent eError(New Exception("No hay registros para copiar") With {
                                    .Source = "SDKProMigrations.CopiarRegistrosDesdeBDModelo"})
            Else
                Dim stwo As New Stopwatch
                stwo.Start()
                For Each rc As RefCombo In list
                    ' K.Create makes the new row for the current database, while KModelo is used
                    ' only for reading. ComboID is not copied from the source row.
                    Dim rw As RefCombo = K.Create(Of RefCombo)()
                    With rw
                        .AccountingCatalogID = rc.AccountingCatalogID
                        .CboGroupName = rc.CboGroupName
                        .CboOrder = rc.CboOrder
                        .ComboCategoryName = rc.ComboCategoryName
                        .CountryID = rc.CountryID
                        .CreatedBy = rc.CreatedBy
                        .CreatedOn = rc.CreatedOn
                        .Custom1 = rc.Custom1
                        .Custom2 = rc.Custom2
                        .DeletedBy = rc.DeletedBy
                        .DeletedOn = rc.DeletedOn
                        .Description = rc.Description
                        .ItemData = rc.ItemData
                        .ItemValue = rc.ItemValue
                        .OldResID = rc.OldResID
                        .ResIDItemValue = rc.ResIDItemValue
                        .SecurityLevel = rc.SecurityLevel
                        .UserEditable = rc.UserEditable
                        .UserID = rc.UserID
                        .VersionSync = rc.VersionSync
                        .Insert()
                    End With

                    ' The per-row message reports the group name, the ComboID read from the new
                    ' row after Insert, and the ItemData.
                    If ShowEventMessage Then
                        RaiseEvent eMessage("engRefCombo-Nuevo '" & rw.CboGroupName & "'," & rw.ComboID & ",'" & rw.ItemData & "'")
                    End If
                Next

                stwo.Stop()
                ' Elapsed milliseconds are divided by 1000 and rounded to two places, so 1234 ms
                ' is shown as 1.23 seconds.
                RaiseEvent eMessage("Proceso terminado, tiempo transcurrido " & Math.Round(stwo.ElapsedMilliseconds / 1000, 2) & " segundos")
            End If
        Else
            ' If the model database cannot be reached, only this error is raised and the current
            ' database is left untouched.
            RaiseEvent eError(New Exception("No se pudo establecer la conexión a la base modelo, favor de verificar la cadena de conexión") With {
                                    .Source = "SDKProMigrations.CopiarRegistrosDesdeBDModelo"})
        End If

    End Sub


#End Region

End Class
