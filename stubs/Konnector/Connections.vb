' Stand-in for the connection types of the vendor's Konnector ORM (ORM.Connections), which no
' registry serves. Each one opens an ADO.NET connection for its database engine.
Imports System.Data.Common

Namespace ORM.Connections

    Public Interface IConnection
        Property ConnectionString As String
        Function Open() As IDbConnection
        ReadOnly Property IdentityQuery As String
    End Interface

    Public Class DBSQLConnection
        Implements IConnection

        Public Property ConnectionString As String Implements IConnection.ConnectionString

        Public Function Open() As IDbConnection Implements IConnection.Open
            Dim cn As New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            Return cn
        End Function

        Public ReadOnly Property IdentityQuery As String Implements IConnection.IdentityQuery
            Get
                Return "SELECT @@IDENTITY"
            End Get
        End Property
    End Class

    Public Class DBAccessConnection
        Implements IConnection

        Public Property ConnectionString As String Implements IConnection.ConnectionString

        Public Function Open() As IDbConnection Implements IConnection.Open
            Dim cn As DbConnection = If(OnWindows, New OleDb.OleDbConnection(ConnectionString), Connect(ConnectionString))
            cn.Open()
            Return cn
        End Function

        Public ReadOnly Property IdentityQuery As String Implements IConnection.IdentityQuery
            Get
                Return If(OnWindows, "SELECT @@IDENTITY", "SELECT last_insert_rowid()")
            End Get
        End Property
    End Class

End Namespace
