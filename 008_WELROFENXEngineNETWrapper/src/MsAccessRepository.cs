using System;
using System.Data;
using System.Data.OleDb;
using System.Collections.Generic;
using System.Text;
using WELROFEN.XEngineNETWrapper.Tools;
using WELROFEN.XEngineNETWrapper.Entities;

namespace WELROFEN.XEngineNETWrapper
{
	/// <summary>
	/// Repositorio para operaciones de configuración de la base de Access.
	/// </summary>
	public class MsAccessRepository : IMsAccessRepository
	{
		private Dictionary<string, Dictionary<string, Dictionary<string, string>>> _tablesFieldsDictionary = new Dictionary<string, Dictionary<string, Dictionary<string, string>>>(StringComparer.OrdinalIgnoreCase);
		private Dictionary<string, List<TableIndex>> _tablesIndexesDictionary = new Dictionary<string, List<TableIndex>>(StringComparer.OrdinalIgnoreCase);
		private List<string> _queriesList = new List<string>();
		private List<string> _proceduresList = new List<string>();
		private string _databaseModelPath = null;

		private string _connectionString;
		private const UInt16 DB_PT_UNKNOWN = 1;
		private const UInt16 DB_PT_PROCEDURE = 2;
		private const UInt16 DB_PT_FUNCTION = 3;

		public string ConnectionString
		{
			get
			{
				return _connectionString;
			}
			set
			{
				_connectionString = value;
			}
		}

		/// <summary>
		/// Diccionario que contiene los campos de cada tabla de la base de datos.
		/// Key: Nombre de la tabla/vista
		/// Value: Campos de la tabla/vista
		///     Key: Nombre del campo
		///     Value: Diccionario que contiene las propiedades para cada campo
		///         Key: Nombre de la propiedad
		///         Value: Valor de la propiedad
		/// </summary>
		public Dictionary<string, Dictionary<string, Dictionary<string, string>>> TablesFieldsDictionary
		{
			get
			{
				return _tablesFieldsDictionary;
			}
			set
			{
				_tablesFieldsDictionary = value;
			}
		}

		/// <summary>
		/// Diccionario que contiene las propiedades de cada indice de cada tabla de la base de datos.
		/// Key: Nombre de la tabla/vista
		/// Value: Lista de propiedades de cada índice de la tabla.
		/// </summary>
		public Dictionary<string, List<TableIndex>> TablesIndexesDictionary
		{
			get
			{
				return _tablesIndexesDictionary;
			}
			set
			{
				_tablesIndexesDictionary = value;
			}
		}

		/// <summary>
		/// Lista de nombres de las consultas de la base de datos.
		/// </summary>
		public List<string> QueriesList
		{
			get
			{
				return _queriesList;
			}
			set
			{
				_queriesList = value;
			}
		}

		/// <summary>
		/// Lista de nombres de los procedimientos de la base de datos.
		/// </summary>
		public List<string> ProceduresList
		{
			get
			{
				return _proceduresList;
			}
			set
			{
				_proceduresList = value;
			}
		}

		/// <summary>
		/// Ruta de la base de datos de modelo, necesaria para obtener la configuración de las vistas. Es necesario especificar esta propiedad si no se quiere estar actualizando el archivo de configuración.
		/// </summary>
		public string DatabaseModelPath
		{
			get
			{
				return _databaseModelPath;
			}
			set
			{
				_databaseModelPath = value;
			}
		}

		/// <summary>
		/// Prueba la conexión a la base de datos de Access.
		/// </summary>
		/// <param name="messageError"></param>
		/// <returns></returns>
		public bool TestConnection(out string messageError)
		{
			messageError = null;

			bool success = false;

			if (!String.IsNullOrEmpty(_connectionString))
			{
				using (OleDbConnection connection = new OleDbConnection(_connectionString))
				{
					try
					{
						connection.Open();

						success = true;
					}
					catch (OleDbException exception)
					{
						messageError = exception.Message;
					}
				}
			}
			else
			{
				messageError = "Cadena de conexión de MSAccess no está definido.";
			}

			return success;
		}

		/// <summary>
		/// Obtiene las configuraciones de las tablas, índices, vistas y procedimientos de la base de datos de MSAccess fuente, almacenando los datos en diccionarios internos.
		/// </summary>
		/// <param name="messageError"></param>
		public void GetDatabaseSchema(out string messageError)
		{
			messageError = null;

			if (!String.IsNullOrEmpty(_connectionString))
			{
				using (OleDbConnection connection = new OleDbConnection(_connectionString))
				{
					try
					{
						// Abre la conexión a la fuente de datos.
						connection.Open();

						Console.WriteLine("Leyendo tablas de MSAccess modelo ...");

						// Recupera las tablas.
						DataTable schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables,
							new object[] { null, null, null, "TABLE" });

						foreach (DataRow tableRow in schemaTable.Rows)
						{
							string tableName = tableRow["TABLE_NAME"].ToString();

							// Excluye las consultas de errores temporales del instalador de la aplicación de MSAccess y tablas del sistema.
							if (!tableName.Equals("engViewSchema") && !tableName.Equals("Paste Errors") && !tableName.Equals("Errores de pegado")
								&& !tableName.Substring(0, 1).Equals("~") && !tableName.Equals("Errores de conversión") && !tableName.Equals("Conversion Errors"))
							{
								// Obtiene el esquema de la tabla para obtener su estructura.
								DataTable fieldsTable = connection.GetSchema("Columns", new string[] { null, null, tableName });

								// Si la tabla no tiene campos, la excluye.
								if (fieldsTable.Rows.Count > 0)
								{
									// Obtiene el esquema de la tabla para obtener las propiedades de cada campo.
									string selectQuery = "SELECT * FROM [" + tableName + "]";
									OleDbCommand selectCommand = new OleDbCommand(selectQuery, connection);
									OleDbDataReader fieldReader = selectCommand.ExecuteReader(CommandBehavior.KeyInfo);
									DataTable schemaFieldTable = fieldReader.GetSchemaTable();

									// prefix, suffix, unsigned, null y extra no existen en Access

									// Diccionario para almacenar las propiedades de cada campo.
									Dictionary<string, Dictionary<string, string>> fieldsDictionary = new Dictionary<string, Dictionary<string, string>>();

									// Recupera las propiedades de cada campo de la tabla.
									foreach (DataRow fieldRow in schemaFieldTable.Rows)
									{
										Dictionary<string, string> propertiesDictionary = new Dictionary<string, string>();

										// Extrae las propiedades del campo.
										foreach (DataColumn fieldColumn in schemaFieldTable.Columns)
										{
											switch(fieldColumn.ColumnName)
											{
												case "ColumnName":
												case "ColumnSize":
												case "DataType":
												case "ProviderType":
												case "IsKey":
												case "IsAutoIncrement":
												case "AllowDBNull":
												case "DefaultValue":
													propertiesDictionary.Add(fieldColumn.ColumnName, fieldRow[fieldColumn].ToString());
													break;
											}											
										}
										
										// Agraga las propiedades del campo en el diccionario de campos.
										fieldsDictionary.Add(fieldRow["ColumnName"].ToString(), propertiesDictionary);
									}

									// Agrega el diccionario de campos en el diccionario de tablas.
									_tablesFieldsDictionary.Add(tableName, fieldsDictionary);

									// Obtiene el esquema de los índices de la tabla.
									DataTable indexesTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Indexes,
										new object[] { null, null, null, null, tableName });

									// Lista para almacenar las propiedades de cada índice.
									List<TableIndex> indexesList = new List<TableIndex>();

									// Recupera las propiedades de cada índice de la tabla.
									foreach (DataRow indexRow in indexesTable.Rows)
									{
										// Agraga las propiedades del índice a la lista.
										indexesList.Add(new TableIndex()
										{
											ColumnName = indexRow["COLUMN_NAME"].ToString(),
											IndexName = indexRow["INDEX_NAME"].ToString(),
											IsClustered = Convert.ToBoolean(indexRow["CLUSTERED"]),
											IsPrimaryKey = Convert.ToBoolean(indexRow["PRIMARY_KEY"]),
											IsUnique = Convert.ToBoolean(indexRow["UNIQUE"])
										});
									}

									// Si la tabla tiene índices, agrega la lista a aquellas tablas que contengan mínimo un índice.
									if (indexesList.Count > 0)
									{
										_tablesIndexesDictionary.Add(tableName, indexesList);
									}

									fieldReader.Close();
								}
							}
						}

						Console.WriteLine("Leyendo consultas de MSAccess modelo ...");

						List<Query> queryList = GetQueriesByDependency(out messageError);

						if (!String.IsNullOrEmpty(messageError))
						{
							throw new Exception(messageError);
						}

						// Recupera las vistas.
						schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables,
							new object[] { null, null, null, "VIEW" });

						for (int i = 0; i < schemaTable.Rows.Count; i++)
						{
							if (!queryList.Exists(q => q.Name.Equals(schemaTable.Rows[i].ItemArray[2].ToString())))
							{
								queryList.Add(new Query()
								{
									Name = schemaTable.Rows[i].ItemArray[2].ToString()
								});
							}
						}

						Console.WriteLine("Leyendo procedimientos de MSAccess modelo ...");

						// Recupera los procedimientos.
						schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Procedures,
							new object[] { null, null, null, null });

						List<string> functions = new List<string>();

						for (int i = 0; i < schemaTable.Rows.Count; i++)
						{
							// Solo procedmientos tipo query.
							if (Convert.ToInt16(schemaTable.Rows[i].ItemArray[3]) == DB_PT_PROCEDURE) // 2 = Procedimiento, 3 = Función.
							{
								if (!queryList.Exists(q => q.Name.Equals(schemaTable.Rows[i].ItemArray[2].ToString())))
								{
									queryList.Add(new Query()
									{
										Name = schemaTable.Rows[i].ItemArray[2].ToString()
									});
								}
							}
							else if (Convert.ToInt16(schemaTable.Rows[i].ItemArray[3]) == DB_PT_FUNCTION)
							{
								functions.Add(schemaTable.Rows[i].ItemArray[2].ToString());

								if (!queryList.Exists(q => q.Name.Equals(schemaTable.Rows[i].ItemArray[2].ToString())))
								{
									queryList.Add(new Query()
									{
										Name = schemaTable.Rows[i].ItemArray[2].ToString()
									});
								}
							}
						}

						List<string> sortedQueries = SortViewsByDependency(queryList, out messageError);

						foreach (string query in sortedQueries)
						{
							if (functions.Exists(q => q.Equals(query)))
							{
								_proceduresList.Add(query);
							}
						}

						foreach (string query in sortedQueries)
						{
							if (!functions.Exists(q => q.Equals(query)))
							{
								_queriesList.Add(query);
							}
						}
					}
					catch (OleDbException exception)
					{
						messageError = exception.Message;
					}
					catch (Exception exception)
					{
						messageError = exception.Message;
					}
				}
			}
		}

		/// <summary>
		/// Obtiene los nombres de las consultas y procedimientos de la base de datos de MSAccess fuente, almacenándolos en listas internas.
		/// </summary>
		/// <param name="messageError"></param>
		public void GetQueriesAndProceduresNames(out string messageError)
		{
			messageError = null;

			if (!String.IsNullOrEmpty(_connectionString))
			{
				using (OleDbConnection connection = new OleDbConnection(_connectionString))
				{
					try
					{
						// Abre la conexión a la fuente de datos.
						connection.Open();

						Console.WriteLine("Leyendo consultas de MSAccess modelo ...");

						// Recupera las vistas.
						DataTable schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables,
							new object[] { null, null, null, "VIEW" });

						for (int i = 0; i < schemaTable.Rows.Count; i++)
						{
							_queriesList.Add(schemaTable.Rows[i].ItemArray[2].ToString());
						}

						Console.WriteLine("Leyendo procedimientos de MSAccess modelo ...");

						// Recupera los procedimientos.
						schemaTable = connection.GetOleDbSchemaTable(OleDbSchemaGuid.Procedures,
							new object[] { null, null, null, null });

						for (int i = 0; i < schemaTable.Rows.Count; i++)
						{
							// Solo procedmientos tipo query.
							if (Convert.ToInt16(schemaTable.Rows[i].ItemArray[3]) == DB_PT_PROCEDURE) // 2 = Procedimiento, 3 = Función.
							{
								_queriesList.Add(schemaTable.Rows[i].ItemArray[2].ToString());
							}
							else if (Convert.ToInt16(schemaTable.Rows[i].ItemArray[3]) == DB_PT_FUNCTION)
							{
								_proceduresList.Add(schemaTable.Rows[i].ItemArray[2].ToString());
							}
						}
					}
					catch (OleDbException exception)
					{
						messageError = exception.Message;
					}
					catch (Exception exception)
					{
						messageError = exception.Message;
					}
				}
			}
		}

		/// <summary>
		/// Obtiene la definición de la query y el tipo de acceso.
		/// </summary>
		/// <param name="viewFunctionName"></param>
		/// <param name="messageError"></param>
		public ViewFunctionDefinition GetViewFunctionDefinition(string viewFunctionName, out string messageError)
		{
			messageError = null;
			ViewFunctionDefinition viewFunctionDefinition = null;
			String sql = null;

			if (!String.IsNullOrEmpty(_databaseModelPath))
			{
				sql = String.Format("SELECT AccessViewTypeId, TextHeader, TextBody FROM engViewSchema IN '{0}' WHERE AccessViewName = @accessViewName",
					_databaseModelPath.Replace("'", "''"));
			}
			else
			{
				sql = "SELECT AccessViewTypeId, TextHeader, TextBody FROM engViewSchema WHERE AccessViewName = @accessViewName";
			}

			using (OleDbConnection connection = new OleDbConnection(_connectionString))
			{
				try
				{
					connection.Open();

					OleDbCommand command = new OleDbCommand(sql, connection);
					command.Parameters.AddWithValue("@accessViewName", viewFunctionName);

					using(OleDbDataReader reader = command.ExecuteReader())
					{
						if (reader.Read())
						{
							viewFunctionDefinition = new ViewFunctionDefinition()
							{
								AccessViewTypeId = reader.GetInt16(0),
								TextHeader = reader.GetString(1),
								TextBody = reader.GetString(2)
							};
						}
					}
				}
				catch (OleDbException exception)
				{
					messageError = exception.Message;
				}
				catch (Exception exception)
				{
					messageError = exception.Message;
				}
			}

			return viewFunctionDefinition;
		}

		/// <summary>
		/// Valida que la fuente y el modelo de datos se encuentren con la misma versión de Comercial, regresando false sino es asi.
		/// </summary>
		/// <param name="messageError"></param>
		/// <returns></returns>
		public bool MsAccessDatabasesAreSynchronized(out string messageError)
		{
			messageError = null;

			int dbAppVersion = GetDbAppVersion(out messageError);

			if (!String.IsNullOrEmpty(messageError))
			{
				return false;
			}

			int dbModelVersion = GetDbModelVersion(out messageError);

			if (!String.IsNullOrEmpty(messageError))
			{
				return false;
			}
			else if (dbModelVersion != dbAppVersion)
			{
				messageError = "Es posible que la base de datos a convertir no este actualizada con la versión más reciente de Comercial";
				return false;
			}
			else
				return true;
		}

		/// <summary>
		/// Obtiene una lista de las queries en el orden en que deben de ser creadas basado en dependencias.
		/// </summary>
		/// <param name="messageError"></param>
		/// <returns></returns>
		private List<Query> GetQueriesByDependency(out string messageError)
		{
			messageError = null;

			DataTable queryTable = new DataTable();
			string queryText = @"SELECT DISTINCT o.Name AS [QueryName], o1.Name AS [References] FROM MSysObjects AS o1 RIGHT JOIN (MSysQueries AS q INNER JOIN MSysObjects AS o ON q.ObjectId = o.Id) ON o1.Name = q.Name1 WHERE (((o.Type) = 5) AND ((o.Flags) <> 3) AND ((o1.Type) = 5))";
			string lastQuery = null;
			List<Query> queryList = new List<Query>();

			using (OleDbConnection connection = new OleDbConnection(_connectionString))
			{
				try
				{
					connection.Open();

					OleDbCommand command = new OleDbCommand(queryText, connection);

					using (OleDbDataAdapter adapter = new OleDbDataAdapter(command))
					{
						adapter.Fill(queryTable);

						foreach (DataRow queryRow in queryTable.Rows)
						{
							if (queryRow["QueryName"].ToString() != lastQuery)
							{
								Query query = new Query()
								{
									Name = queryRow["QueryName"].ToString(),
									DependsOn = new List<string>() { queryRow["References"].ToString() }
								};

								queryList.Add(query);
							}
							else
							{
								Query query = queryList.Find(q => q.Name == queryRow["QueryName"].ToString());
								query.DependsOn.Add(queryRow["References"].ToString());
							}

							lastQuery = queryRow["QueryName"].ToString();
						}
					}
				}
				catch (OleDbException exception)
				{
					messageError = exception.Message;
				}
				catch (Exception exception)
				{
					messageError = exception.Message;
				}
			}

			return queryList;
		}

		/// <summary>
		/// Obtiene una lista de las vistas ordenadas por dependencias.
		/// </summary>
		/// <param name="queryList"></param>
		/// <param name="messageError"></param>
		/// <returns></returns>
		private List<string> SortViewsByDependency(List<Query> queryList, out string messageError)
		{
			messageError = null;

			List<string> sortedQueries = new List<string>();
			int[] sorted = GetTopologicalSortOrder(queryList);

			for (int i = sorted.Length - 1; i >= 0; i--)
			{
				Query query = queryList[sorted[i]];
				sortedQueries.Add(query.Name);
			}

			return sortedQueries;
		}

		/// <summary>
		/// Obtiene orden en el que las queries deben de ser ordenadas para resolver todas las dependencias.
		/// </summary>
		/// <param name="queries"></param>
		/// <returns></returns>
		private int[] GetTopologicalSortOrder(List<Query> queries)
		{
			TopologicalSorter tsorter = new TopologicalSorter(queries.Count);
			Dictionary<string, int> queryDictionary = new Dictionary<string, int>();

			for (int i = 0; i < queries.Count; i++)
			{
				queryDictionary[queries[i].Name.ToLower()] = tsorter.AddVertex(i);
			}

			for (int i = 0; i < queries.Count; i++)
			{
				if (queries[i].DependsOn != null)
				{
					for (int j = 0; j < queries[i].DependsOn.Count; j++)
					{
						if (queries.Exists(q => q.Name == queries[i].DependsOn[j]))
						{
							tsorter.AddEdge(i, queryDictionary[queries[i].DependsOn[j].ToLower()]);
						}
					}
				}
			}

			return tsorter.Sort();
		}

		/// <summary>
		/// Obtiene el campo DBVersion de la tabla de Parámetros de la base de datos de MSAccess fuente.
		/// (-1) Si existió algún error al buscar los registros.
		/// </summary>
		/// <param name="messageError"></param>
		/// <returns></returns>
		private int GetDbAppVersion(out string messageError)
		{
			messageError = null;
			int dbAppVersion = 0;

			string sql = "SELECT Value FROM engParameter WHERE [Key] = 'DBVersion'";

			using (OleDbConnection connection = new OleDbConnection(_connectionString))
			{
				try
				{
					connection.Open();

					OleDbCommand command = new OleDbCommand(sql, connection);

					using (OleDbDataReader reader = command.ExecuteReader())
					{
						if (reader.Read() && reader.HasRows)
						{
							dbAppVersion = Convert.ToInt32(reader.GetString(0).ToString());
						}
					}

					if (dbAppVersion == 0)
					{
						throw new Exception("Campo DBVersion no está definido en MSAccess.");
					}
				}
				catch (OleDbException exception)
				{
					messageError = exception.Message;
					dbAppVersion = -1;
				}
				catch (Exception exception)
				{
					messageError = exception.Message;
					dbAppVersion = -1;
				}
			}

			return dbAppVersion;
		}

		/// <summary>
		/// Obtiene el campo DBVersion de la tabla de Parámetros de la base de datos de MSAccess modelo.
		/// (-1) Si existió algún error al buscar los registros.
		/// </summary>
		/// <param name="messageError"></param>
		/// <returns></returns>
		private int GetDbModelVersion(out string messageError)
		{
			messageError = null;
			int dbModelVersion = 0;

			string sql = String.Format("SELECT Value FROM engParameter IN '{0}' WHERE [Key] = 'DBVersion'",
				(_databaseModelPath ?? String.Empty).Replace("'", "''"));

			using (OleDbConnection connection = new OleDbConnection(_connectionString))
			{
				try
				{
					connection.Open();

					OleDbCommand command = new OleDbCommand(sql, connection);

					using (OleDbDataReader reader = command.ExecuteReader())
					{
						if (reader.Read() && reader.HasRows)
						{
							dbModelVersion = Convert.ToInt32(reader.GetString(0).ToString());
						}
					}

					if (dbModelVersion == 0)
					{
						throw new Exception("Campo DBVersion no está definido en MSAccess.");
					}
				}
				catch (OleDbException exception)
				{
					messageError = exception.Message;
					dbModelVersion = -1;
				}
				catch (Exception exception)
				{
					messageError = exception.Message;
					dbModelVersion = -1;
				}
			}

			return dbModelVersion;
		}
	}
}
