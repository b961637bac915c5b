''' <summary>
''' Connection test for each database engine: it opens and closes a connection of the engine's
''' type (SDKGetConnectionType) with the given connection string.
''' </summary>
Public Class SDKGetTestConnectionTypes
    Public Shared Function GetTestConnection(ByVal engine As SDKSettings.DBEngine) As ITestConnection
        Return New EngineTestConnection With {.Engine = engine}
    End Function

    Private Class EngineTestConnection
        Implements ITestConnection

        Public Property Engine As SDKSettings.DBEngine

        Public Function TestConnection(ConnectionString As String) As Boolean Implements ITestConnection.TestConnection
            Dim conn = SDKGetConnectionType.GetConnection(Engine)
            If conn Is Nothing Then Return False
            conn.ConnectionString = ConnectionString
            Try
                conn.Open().Dispose()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Class
