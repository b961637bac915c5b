''' <summary>
''' Runs CopiarEngRefComboDesdeBDModelo on a new clsMain. While it runs, that object's eError and
''' eMessage events are written back into its own log under the MigrationProcess name. Exceptions
''' that escape the call go to the application log instead.
''' </summary>
Public Class SDKProMigration

    Private WithEvents sdkMain As clsMain
    Private Const PROCESS_NAME As String = "MigrationProcess"

    Public Sub New()
        sdkMain = Nothing
    End Sub
    Public Sub CopiarEngRefComboDesdeBDModelo(Filtros As String, Optional DeleteFirst As Boolean = True, Optional ShowEventMessage As Boolean = True)
        Try
            ' Assigning the WithEvents field binds the handlers below to this instance before the
            ' copy starts.
            sdkMain = New clsMain
            sdkMain.CopiarEngRefComboDesdeBDModelo(Filtros, DeleteFirst, ShowEventMessage)
        Catch ex As Exception
            My.Application.Log.WriteException(ex)
        End Try
    End Sub

    Private Sub SyncErrorHandler(ByVal ex As Exception) Handles sdkMain.eError
        sdkMain.RegistrarEventoEnBitacora(PROCESS_NAME, ex.Message, Enumeraciones.EvenTypeEnum.Problema, ex.HResult)
    End Sub

    Private Sub SyncMessageHandler(ByVal message As String) Handles sdkMain.eMessage
        sdkMain.RegistrarEventoEnBitacora(PROCESS_NAME, message, Enumeraciones.EvenTypeEnum.Información, 0L)
    End Sub
End Class
