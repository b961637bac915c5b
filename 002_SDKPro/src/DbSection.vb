''' <summary>
''' Plain property holder for database connection settings: an integer engine selector, data source,
''' catalog, user and password, with no validation.
''' </summary>
Public Class DbSection

	''' <returns>Int32</returns>
	Public Property DbEngine As Integer
	''' <returns>String</returns>
	Public Property DataSource As String
	''' <returns>String</returns>
	Public Property InitialCatalog As String
	''' <returns>String</returns>
	Public Property User As String
	''' <returns>String</returns>
	Public Property Password As String
End Class
