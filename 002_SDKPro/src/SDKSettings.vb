''' <summary>
''' Holds login credentials, a connection string and the database engine, Access as 1 or SQL Server
''' as 2.
''' </summary>
Public Class SDKSettings

    Public Property UserName As String
    Public Property Password As String
    Public Property Engine As DBEngine
    Public Property ConnectionString As String

    Private _Connection As Connections.IConnection

    Public Enum DBEngine
        ACCESS = 1
        MSSQL = 2
    End Enum

End Class
