' Wraps a late-bound COM object created from "XengineLib.clsMain" and opens its data connection in
' one of two ways: from the most recent data source section of an .ini file, or from a connection
' string the caller sets. Both ways build the connection in the object's DataLayer and test it
' with an ITestConnection chosen by database engine. They then set the owned business entity,
' using OwnedBusinessEntityID when it is positive and a table lookup otherwise. Dispose closes the
' DataLayer connection.
Imports SDKPro.SDKSettings
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.IO
Public Class XengineLib
    Implements IDisposable
    ''' <summary>
    ''' Held as Object, so every member call on it is resolved at run time, and a misspelled member
    ''' fails only when it is reached.
    ''' </summary>
    Private _Xengine As Object
	Private _PathIni As String = String.Empty
	''' <summary>
	''' Para obtener o establecer cadena de conexión del datasource usado por el SDK. Altamente Recomendada a usuarios de WINFORMS
	''' </summary>

	Public Property ConnectionString As String
	''' <summary>
	''' A value above zero is used as is; zero or less makes the connect methods look an entity up
	''' in orgBusinessEntity instead.
	''' </summary>
	Public Property OwnedBusinessEntityID As Long
	Public Sub New(inifile As String)
		' Or does not short-circuit, so File.Exists runs even for an empty path; either case
		' throws before any COM object is created.
		If inifile = "" Or Not File.Exists(inifile) Then
			Throw New Exception("No se encontró el archivo .ini en la ruta especificada") With {.Source = "XengineLib.New"}
		Else
			_PathIni = inifile
		End If
		_Xengine = CreateObject("XengineLib.clsMain")
		' CreateConnection catches its own exceptions and returns False, so any failure inside it
		' surfaces here as this generic message.
		If Not CreateConnection() Then

			Throw New Exception("No se pudo crear la conexión") With {.Source = "XengineLib.New"}
		End If

	End Sub
	''' <summary>
	''' Creates no COM object; _Xengine stays empty until CreateConnectionByConnectionString runs or
	''' the Xengine property picks up modMain.Xengine.
	''' </summary>
	Sub New()


	End Sub
	Public Function CreateConnectionByConnectionString() As Boolean
		Try

			Dim _cs = String.Empty
			_Xengine = CreateObject("XengineLib.clsMain")
			' With an empty ConnectionString nothing is connected, yet the method still returns
			' True.
			If Not String.IsNullOrEmpty(ConnectionString) Then
				If ConnectionString.ToLower.Contains("provider=sqlncli") Then
					' Only for the sqlncli provider, the keys "database" and "user" are renamed
					' case-insensitively, so "Database=D;User=U" becomes
					' "Initial Catalog=D;User Id=U".
					_cs = Regex.Replace(ConnectionString, "(?<=(^|;)\s*)database(?=\s*=)", "Initial Catalog", RegexOptions.IgnoreCase)
					_cs = Regex.Replace(_cs, "(?<=(^|;)\s*)user(?=\s*=)", "User Id", RegexOptions.IgnoreCase)
				Else
					_cs = ConnectionString

				End If
				_Xengine.DataLayer.CreateConnection(_cs)
				' The DataLayer keeps the caller's original string, with the key names not
				' rewritten.
				_Xengine.DataLayer.FullConnectionString = ConnectionString
				' Or does not short-circuit, so ProbarConexion runs even when the connection
				' string is Nothing.
				If _Xengine.DataLayer.cn.ConnectionString Is Nothing Or Not ProbarConexion() Then
					Throw New Exception("No se estableció conexión con la fuente de datos.") With {.Source = "XengineLib.CreateConnectionByConnectionString"}
				End If
				If _OwnedBusinessEntityID > 0 Then
					_Xengine.OwnedBusinessEntityID = _OwnedBusinessEntityID
				Else
					_Xengine.OwnedBusinessEntityID = _Xengine.getValue(_Xengine.DLookUp("BusinessEntityID", "orgBusinessEntity", "DeletedOn is Null AND BusinessEntityID > 0 AND isOwned<>0"))
				End If
			End If

			Return True
		Catch ex As Exception
			_Xengine = Nothing

			Throw ex
		End Try
	End Function

	Private Function CreateConnection() As Boolean
		Dim sDS1 As String = String.Empty
		Dim DataSource As String = ""
		Dim resp As Boolean = True
		Try

			_Xengine.DataLayer.IniFile = _PathIni
			' DS1 in RecentDatasources names the section to read; for example, DS1=2 selects
			' section "DB2".
			_Xengine.DataLayer.DBSection = "RecentDatasources"
			_Xengine.DataLayer.WriteIni("Dirty", 0)
			sDS1 = _Xengine.DataLayer.GetIni("DS1")
			_Xengine.DataLayer.DBSection = "DB" & sDS1
			Dim oDBSection As New DbSection
			With oDBSection
				.DbEngine = _Xengine.DataLayer.GetIni("DBEngine")
				.DataSource = _Xengine.DataLayer.GetIni("DataSource")
				.InitialCatalog = _Xengine.DataLayer.GetIni("InitialCatalog")
				.User = _Xengine.DataLayer.GetIni("User")
				' The stored password is decrypted by the COM object before use.
				.Password = _Xengine.DecryptString(_Xengine.DataLayer.GetIni("Password"))

			End With
			If CreateConnectionByDBSection(oDBSection) Then
				If _OwnedBusinessEntityID > 0 Then
					_Xengine.OwnedBusinessEntityID = _OwnedBusinessEntityID
				Else
					_Xengine.OwnedBusinessEntityID = _Xengine.getValue(Xengine.DLookup("BusinessEntityID", "orgBusinessEntity", "DeletedOn is Null AND BusinessEntityID > 0 AND isOwned<>0"))
				End If
			End If
		Catch ex As Exception
			resp = False
		End Try

		Return resp
	End Function
	Public Function CreateConnectionByDBSection(DBSection As DbSection) As Boolean
		Dim DataSource As String
		Try

			' Engine 1 takes the Access path, which needs only a file and a password; any other
			' value is treated as SQL Server. DataSource is built only for the error message.
			If DBSection.DbEngine = 1 Then
				DataSource = DBSection.DataSource
				_Xengine.DataLayer.CreateConnectionAccess(DBSection.DataSource, DBSection.Password)
			Else
				DataSource = String.Format("{0}\{1}", DBSection.DataSource, DBSection.InitialCatalog)
				_Xengine.DataLayer.CreateConnectionMSSQL(DBSection.DataSource, DBSection.InitialCatalog, DBSection.User, DBSection.Password)
			End If
			If _Xengine.DataLayer.FullConnectionString Is Nothing Or Not ProbarConexion() Then
				Throw New Exception($"No se estableció conexión con la fuente de datos: {DataSource},{DBSection.InitialCatalog}") With {.Source = "XengineLib.CreateConnectionByDBSection"}

			Else
				' Writes the string the DataLayer built back to ConnectionString, so callers see
				' the connection that is actually in use.
				ConnectionString = _Xengine.DataLayer.FullConnectionString
				Return True
			End If
		Catch ex As Exception
			_Xengine = Nothing

			Throw ex
		End Try
	End Function
	Public Function GetConnectionString() As String
		Return _Xengine.DataLayer.FullConnectionString
	End Function
	Public Function DecryptString(texto As String) As String
		Return _Xengine.DecryptString(texto)
	End Function
	Public Function GetDBEngine() As DBEngine
		Return _Xengine.DataLayer.DBEngine
	End Function
	Public ReadOnly Property Xengine As Object
		Get
			' Falls back to the module-level instance when this wrapper has none of its own.
			If _Xengine Is Nothing AndAlso modMain.Xengine IsNot Nothing Then _Xengine = modMain.Xengine
			Return _Xengine
		End Get
	End Property

	Private Function ProbarConexion() As Boolean
		Dim resp As Boolean = True
		Dim cs = GetConnectionString()
		' For non-Access engines, any segment containing "provider" is dropped, so
		' "Provider=X;Data Source=S" becomes "Data Source=S".
		If GetDBEngine() <> DBEngine.ACCESS Then
			Dim p = ";"
			cs = String.Join(p, GetConnectionString.Split(";"c).Where(Function(s As String) Not s.ToLower.Contains("provider")))
		End If
		Dim Test As ITestConnection
		Test = SDKGetTestConnectionTypes.GetTestConnection(GetDBEngine())
		resp = Test.TestConnection(cs)
		Return resp
	End Function
	Private disposedValue As Boolean

	Protected Overridable Sub Dispose(disposing As Boolean)
		' disposedValue makes repeat Dispose calls do nothing.
		If Not disposedValue Then
			If disposing Then
				If _Xengine IsNot Nothing AndAlso _Xengine.DataLayer IsNot Nothing Then
					_Xengine.Datalayer.DisposeConnection()
				End If
				_Xengine = Nothing
			End If
			disposedValue = True
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
	End Sub
End Class
''' <summary>
''' Implementations are returned per engine by SDKGetTestConnectionTypes.GetTestConnection and are
''' used by ProbarConexion.
''' </summary>
Public Interface ITestConnection

	Function TestConnection(ConnectionString As String) As Boolean
End Interface
