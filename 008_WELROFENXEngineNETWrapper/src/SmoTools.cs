using System;
using System.IO;
using System.ComponentModel;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Data;
using System.Collections.Specialized;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Smo.Wmi;
using WELROFEN.XEngineNETWrapper.Tools;
using WELROFEN.Access2Sql.Tools;

namespace WELROFEN.XEngineNETWrapper
{
    /// <summary>
    /// Interfaz de respaldo de base de datos
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(ISmoToolsEvent))]
    public class SmoTools: ISmoTools
    {
        /// <summary>
        /// Instancias de repositorios
        /// </summary>
        private MsAccessRepository _msAccess = new MsAccessRepository();
        private MsSqlRepository _msSql = new MsSqlRepository();
        
        /// <summary>
        /// Logger
        /// </summary>
        private Logger _logger = null;
        public Logger Logger { get { return _logger; } set { _logger = value; } }
        
        /// <summary>
        /// Dirección de base de datos de sistema (*.comdb) para comparar contra base de datos origen para validar antes de importación que sea una versión equiparable
        /// </summary>
        private string _databaseModelPath = null;
        public string DatabaseModelPath { get { return _databaseModelPath; } set { _databaseModelPath = value; } }
        
        /// <summary>
        /// Repositorio de conexión a SQL Server
        /// </summary>
        public MsSqlRepository MsSql { get { return _msSql; } set { _msSql = value; } }

        /// <summary>
        /// Evento de actualización de progreso
        /// </summary>
        public event ProgressUpdateEventHandler OnProgressUpdateEvent;

        /// <summary>
        /// Evento de verificación de cancelación (al ser ejecutado, el valor de Cancel en CancelEventArgs especifica si se cancela la operación o no)
        /// </summary>
        public event EventHandler<CancelEventArgs> CheckCancel;

        /// <summary>
        /// Método que se ejecuta con el estatus de avance con la operación en base de datos
        /// </summary>
        /// <param name="sender">Objeto quien invoca al evento</param>
        /// <param name="args">Argumentos de respuesta de evento SMO</param>
        private void CompletionStatusInPercent(object sender, PercentCompleteEventArgs args)
        {
            if (OnProgressUpdateEvent != null)
            {
                OnProgressUpdateEvent("Operación en base de datos", 0, "Porcentaje de avance", args.Percent);
            }
        }

        /// <summary>
        /// Método que verifica si desea cancelar operación
        /// </summary>
        /// <returns>true si se debe cancelar la operación</returns>
        private bool OnCheckCancel()
        {
            EventHandler<CancelEventArgs> handler = CheckCancel;
            if (handler != null)
            {
                CancelEventArgs e = new CancelEventArgs();
                handler(this, e);
                return e.Cancel;
            }
            return false;
        }
        
        /// <summary>
        /// Método que verifica si la base de datos existe
        /// </summary>
        /// <param name="serverName">Nombre de instancia</param>
        /// <param name="databaseName">Base de datos</param> 
        /// <param name="user">Usuario de conexión</param>
        /// <param name="password">Contraseña de conexión</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si la operación termina correctamente</returns>
        public bool DatabaseExists(string serverName, string databaseName, string user, string password, out string messageError)
        {
            messageError = null;
            bool result = false;

            try
            {
                // Recupera base de datos
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);
                Database database = dbServer.Databases[databaseName];

                if (database != null)
                {
                    result = true;
                }
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            catch (Exception e)
            {
                if (e.HResult == -2146233087 && e.InnerException != null && e.InnerException.HResult == -2146232060)
                {
                    messageError = string.Format("Error de conexión a SQL Server, contraseña de usuario '{0}' incorrecta", user);
                }
                else
                {
                    messageError = e.Message;
                    if (e.InnerException != null)
                    {
                        messageError += " - " + e.InnerException.Message;
                    }
                }
            }

            return result;
        }
        
        /// <summary>
        /// Método que realiza respaldo de base de datos en la instancia actual de SQL Express
        /// </summary>
        /// <param name="serverName">Nombre de instancia</param>
        /// <param name="databaseName">Base de datos</param>
        /// <param name="backupFilePath">Ruta y el nombre de archivo del respaldo a generar</param>
        /// <param name="user">Usuario de conexión</param>
        /// <param name="password">Contraseña de conexión</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si respaldo se realiza correctamente</returns>
        public bool BackupDatabase(string serverName, string databaseName, string backupFilePath, string user, string password, out string messageError)
        {
            messageError = null;
            bool result = false;
            
            try
            {
                Backup backup = new Backup();

                // Recupera base de datos
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);
                
                backup.Action = BackupActionType.Database;
                backup.Database = databaseName;
                
                // Definición de archivo de respaldo
                if (string.IsNullOrEmpty(backupFilePath))
                {
                    backupFilePath = Path.Combine(dbServer.BackupDirectory, string.Format("{0}_{1}.bak", databaseName, DateTime.Now.ToString("yyyyMMdd_HHmmss")));
                }
                else
                {
                    if (!Directory.Exists(Path.GetDirectoryName(backupFilePath)))
                    {
                        backupFilePath = Path.Combine(dbServer.BackupDirectory, string.Format("{0}_{1}.bak", databaseName, DateTime.Now.ToString("yyyyMMdd_HHmmss")));
                    }
                }

                backup.Devices.AddDevice(backupFilePath, DeviceType.File);
                backup.BackupSetName = string.Format("{0} Britevex Comercial Database Backup", databaseName);
                backup.BackupSetDescription = string.Format("{0} Britevex Comercial Database - Full Backup", databaseName);
                backup.PercentComplete += CompletionStatusInPercent;
                backup.Initialize = true;
                backup.SqlBackup(dbServer);
                
                result = true;
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            
            return result;
        }
        
        /// <summary>
        /// Reduce el log de base de datos
        /// </summary>
        /// <param name="serverName">Nombre de instancia</param>
        /// <param name="databaseName">Base de datos</param> 
        /// <param name="user">Usuario de conexión</param>
        /// <param name="password">Contraseña de conexión</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si operación se realiza correctamente</returns>
        public bool ShrinkDatabase(string serverName, string databaseName, string user, string password, out string messageError)
        {
            messageError = null;
            bool result = false;

            try
            {
                // Recupera base de datos
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);
                Database database = dbServer.Databases[databaseName];

                // Obtiene archivo de log
                DataSet dataSet = database.ExecuteWithResults("SELECT [name] FROM sys.master_files WHERE type_desc = 'LOG' AND database_id = DB_ID()");

                string logFile = dataSet.Tables[0].Rows[0][0].ToString();

                // Reducción de log
                string recoveryModel = database.RecoveryModel == RecoveryModel.Simple ? "SIMPLE" : database.RecoveryModel == RecoveryModel.BulkLogged ? "BULK_LOGGED" : "FULL";
                database.ExecuteNonQuery(string.Format("ALTER DATABASE [{1}] SET RECOVERY SIMPLE; DBCC SHRINKFILE([{0}], 1); ALTER DATABASE [{1}] SET RECOVERY {2};", logFile.Replace("]", "]]"), databaseName.Replace("]", "]]"), recoveryModel));

                result = true;
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }

            return result;
        }
        
        /// <summary>
        /// Método que crea y/o sintoniza la base de datos destino con el archivo MS-Access origen
        /// </summary>
        /// <param name="serverName">Nombre de instancia destino</param>
        /// <param name="destinyDatabasePath">Ruta para generar base de datos si no existe</param>
        /// <param name="destinyDatabaseName">Base de datos destino</param>
        /// <param name="user">Usuario de conexión destino</param>
        /// <param name="password">Contraseña de conexión destino</param>
        /// <param name="originAccessFilePath">Ruta de archivo MDB origen</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si la operación termina correctamente</returns>
        public bool CreateDatabase(string serverName, string destinyDatabasePath, string destinyDatabaseName, string user, string password, string originAccessFilePath, string workingDirectory, out string messageError)
        {
            messageError = null;
            bool result = false;
            Database dataBase = null;
            bool databaseWasCreated = false;

            // Detecta instancia de SQL Server
            ServerConnection serverConnection = new ServerConnection(serverName, user, password);
            Server dbServer = new Server(serverConnection);
            
            try
            {
                // Base de datos a generar
                dataBase = new Database(dbServer, destinyDatabaseName);

                // Ruta de creación
                if (string.IsNullOrEmpty(destinyDatabasePath))
                {
                    // Ruta por defecto
                    destinyDatabasePath = dbServer.InstallDataDirectory;
                }
                else
                {
                    // Valida existencia
                    if (!Directory.Exists(destinyDatabasePath))
                    {
                        destinyDatabasePath = dbServer.InstallDataDirectory;
                    }
                }

                // Proceso de verificación de espacio en disco duro
                string driveName = Path.GetPathRoot(destinyDatabasePath);
                driveName = driveName.Replace(@":\", "");
                DriveInfo driveInfo = new DriveInfo(driveName);

                // Válida que se tenga el espacio mínimo requerido (en KB) en la unidad
                if (((driveInfo.AvailableFreeSpace / 1024) < 602931.2d))
                {
                    throw new Exception("Espacio insuficiente en disco para crear base de datos");
                }
                
                // Lanza evento de avance
                if (OnProgressUpdateEvent != null)
                {
                    OnProgressUpdateEvent("Creando base de datos", 10, "Definiendo archivo de datos", 5);
                }
                
                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    return false;
                }

                // Archivo de datos
                dataBase.FileGroups.Add(new FileGroup(dataBase, "PRIMARY"));
                DataFile dataFile = new DataFile(dataBase.FileGroups["PRIMARY"], destinyDatabaseName, Path.Combine(destinyDatabasePath, string.Format("{0}.mdf", destinyDatabaseName)));
                dataFile.Size = 65536;
                dataFile.GrowthType = FileGrowthType.KB;
                dataFile.Growth = 65536;
                dataBase.FileGroups["PRIMARY"].Files.Add(dataFile);
                
                // Lanza evento de avance
                if (OnProgressUpdateEvent != null)
                {
                    OnProgressUpdateEvent("Creando base de datos", 20, "Definiendo archivo de transacciones", 10);
                }

                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    return false;
                }

                // Archivo de log
                LogFile logFile = new LogFile(dataBase, string.Format("{0}_log", destinyDatabaseName), Path.Combine(destinyDatabasePath, string.Format("{0}_log.ldf", destinyDatabaseName)));
                logFile.Size = 65536;
                logFile.GrowthType = FileGrowthType.KB;
                logFile.Growth = 65536;
                dataBase.LogFiles.Add(logFile);

                // Otorga permisos a directorio local
                if (!GrantAccess(destinyDatabasePath, out messageError))
                {
                    throw new Exception(string.Format("Error en asignación de permisos en {0} - {1}", destinyDatabasePath, messageError));
                }
                
                // Genera base de datos
                dataBase.Create();
                dbServer.Refresh();

                // Marca la base de datos como creada
                databaseWasCreated = true;

                // Lanza evento de avance
                if (OnProgressUpdateEvent != null)
                {
                    OnProgressUpdateEvent("Creando base de datos", 30, "Creando base de datos en servidor", 15);
                }

                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    if (dataBase != null && databaseWasCreated)
                    {
                        // Elimina base de datos
                        dbServer.KillDatabase(destinyDatabaseName);
                    }
                    return false;
                }

                // Creación de esquema
                if (!CreateDatabaseSchema(originAccessFilePath, serverName, destinyDatabaseName, user, password, workingDirectory, out messageError))
                {
                    // Verifica si operación debe cancelarse
                    if (OnCheckCancel())
                    {
                        if (dataBase != null && databaseWasCreated)
                        {
                            // Elimina base de datos
                            dbServer.KillDatabase(destinyDatabaseName);
                        }
                        return false;
                    }

                    // Error al generar esquema
                    throw new SqlServerManagementException(messageError);
                }

                // Lanza evento de avance
                if (OnProgressUpdateEvent != null)
                {
                    OnProgressUpdateEvent("Creando base de datos", 70, "Importando información a las tablas destino", 75);
                }

                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    if (dataBase != null && databaseWasCreated)
                    {
                        // Elimina base de datos
                        dbServer.KillDatabase(destinyDatabaseName);
                    }
                    return false;
                }

                // Importa información desde MS-Access a MS-SQL
                if (!_msSql.ImportInformation(_msAccess, out messageError))
                {
                    // Verifica si operación debe cancelarse
                    if (OnCheckCancel())
                    {
                        if (dataBase != null && databaseWasCreated)
                        {
                            // Elimina base de datos
                            dbServer.KillDatabase(destinyDatabaseName);
                        }
                        return false;
                    }

                    // Error al importar información
                    throw new SqlServerManagementException(messageError);
                }

                // Lanza evento de avance
                if (OnProgressUpdateEvent != null)
                {
                    OnProgressUpdateEvent("Creando base de datos", 80, "Actualizando información de gráficas y plantillas", 90);
                }

                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    if (dataBase != null && databaseWasCreated)
                    {
                        // Elimina base de datos
                        dbServer.KillDatabase(destinyDatabaseName);
                    }
                    return false;
                }

                // Importa información asociada a gráficas y plantillas de Excel desde MS-Access a MS-SQL
                if (!_msSql.UpdateChartsAndExportToExcelInformation(out messageError))
                {
                    // Error al importar información
                    throw new SqlServerManagementException(messageError);
                }

                // Lanza evento de avance
                if (OnProgressUpdateEvent != null)
                {
                    OnProgressUpdateEvent("Creando base de datos", 100, "Actualizando información de gráficas y plantillas", 100);
                }

                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    return false;
                }

                result = true;
            }
            catch (SqlServerManagementException e)
            {
                // Captura de excepción
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }

                // Verifica si se debe elimina base de datos generada
                if (dataBase != null && databaseWasCreated)
                {
                    // Elimina base de datos
                    dbServer.KillDatabase(destinyDatabaseName);
                }
            }
            catch (Exception e)
            {
                // Verifica falla de autenticación
                if (e.HResult == -2146233087 && e.InnerException != null && e.InnerException.HResult == -2146232060)
                {
                    // La clase Server no arroja un SqlServerManagementException en falla de autenticación SQL, impide que sea respaldada correctamente
                    messageError = string.Format("Error de conexión a SQL Server, contraseña de usuario '{0}' incorrecta", user);
                }
                else
                {
                    // Captura de otro tipo de excepción
                    messageError = e.Message;
                    if (e.InnerException != null)
                    {
                        messageError += " - " + e.InnerException.Message;
                    }
                }

                // Verifica si se debe elimina base de datos generada
                if (dataBase != null && databaseWasCreated)
                {
                    // Elimina base de datos
                    dbServer.KillDatabase(destinyDatabaseName);
                }
            }
            
            return result;
        }
        
        /// <summary>
        /// Método que restaura base de datos en la instancia actual de SQL Express
        /// </summary>
        /// <param name="serverName">Nombre de instancia</param>
        /// <param name="databaseName">Base de datos</param>
        /// <param name="backupFilePath">Ruta y el nombre de archivo del respaldo a restaurar</param>
        /// <param name="user">Usuario de conexión</param>
        /// <param name="password">Contraseña de conexión</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <param name="changeDatabaseName">true si el archivo *.mdf y *.ldf resultantes serán calcados al nombre de la base de datos y no al respaldo</param>
        /// <returns>true si respaldo se realiza correctamente</returns>
        public bool RestoreDatabase(string serverName, string databaseName, string backupFilePath, string user, string password, out string messageError, bool changeDatabaseName = false)
        {
            StringBuilder sb = new StringBuilder();
            messageError = null;
            bool result = false;

            try
            {
                // Verifica instancia de SQL Server
                if (!SqlInstanceIsLocal(serverName))
                {
                    throw new SqlServerManagementException("No es posible restaurar un respaldo en servidor remoto. Favor de ejecutar proceso en servidor directamente.");
                }

                sb.AppendLine("Establece conexión con el servidor");

                // Recupera base de datos
                Restore restore = new Restore();
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);

                restore.Database = databaseName;

                // Define archivo de respaldo a restaurar
                sb.AppendLine("Define devices para restaurar");
                restore.Action = RestoreActionType.Database;
                restore.Devices.AddDevice(backupFilePath, DeviceType.File);

                // Recupera y valida información del respaldo
                sb.AppendLine("Obtiene información del archivo de respaldo a restaurar");
                DataTable dataBackupHeader = restore.ReadBackupHeader(dbServer);
                if (dataBackupHeader != null && dataBackupHeader.Rows.Count > 0)
                {
                    sb.AppendLine("Obtiene versión de instancia a utilizar en restauración");
                    if (dbServer.Information.Version != null)
                    {
                        Version serverVersion = new Version(dbServer.Information.Version.Major, dbServer.Information.Version.Minor);
                        string messageVersionError = "Respaldo pertenece a una versión mayor a la versión de la instancia de SQL Server en uso.";

                        // Valida que el SoftwareVersionMajor no sea un valor nulo para evitar una excepción
                        if(dataBackupHeader.Rows[0]["SoftwareVersionMajor"] == DBNull.Value)
                        {
                            throw new SqlServerManagementException(messageVersionError);
                        }
                        Version backupVersion = new Version(Convert.ToInt32(dataBackupHeader.Rows[0]["SoftwareVersionMajor"]), Convert.ToInt32(dataBackupHeader.Rows[0]["SoftwareVersionMinor"]));

                        if (serverVersion < backupVersion)
                        {
                            throw new SqlServerManagementException(messageVersionError);
                        }
                    }
                }
                else
                {
                    throw new SqlServerManagementException("No se puede determinar información del archivo de respaldo a restaurar.");
                }

                // Configuración de archivo de datos
                RelocateFile mdfRelocateFile = new RelocateFile();
                mdfRelocateFile.LogicalFileName = restore.ReadFileList(dbServer).Rows[0][0].ToString();
                
                // Verifica si ya existe la base de datos en servidor para reemplazar archivos de base de datos
                sb.AppendLine("Define ubicación del archivo de datos");
                if (dbServer.Databases[databaseName] != null)
                {
                    mdfRelocateFile.PhysicalFileName = dbServer.Databases[databaseName].FileGroups[0].Files[0].FileName;
                }
                else
                { 
                    mdfRelocateFile.PhysicalFileName = Path.Combine(@"C:\Compac\ComercialSP\BD", string.Format("{0}.mdf", changeDatabaseName ? databaseName : mdfRelocateFile.LogicalFileName));
                }
                
                // Configuración de archivo de transacciones
                RelocateFile ldfRelocateFile = new RelocateFile();
                ldfRelocateFile.LogicalFileName = restore.ReadFileList(dbServer).Rows[1][0].ToString(); 

                // Verifica si ya existe la base de datos en servidor para reemplazar archivos de base de datos
                sb.AppendLine("Define ubicación del archivo de bitácora");
                if (dbServer.Databases[databaseName] != null)
                {
                    ldfRelocateFile.PhysicalFileName = dbServer.Databases[databaseName].LogFiles[0].FileName;
                }
                else
                {
                    ldfRelocateFile.PhysicalFileName = Path.Combine(@"C:\Compac\ComercialSP\BD", string.Format(changeDatabaseName ? @"{0}_log.ldf" : @"{0}.ldf", changeDatabaseName ? databaseName : ldfRelocateFile.LogicalFileName));
                }

                // Configura parámetros de restauración
                restore.RelocateFiles.Add(mdfRelocateFile);
                restore.RelocateFiles.Add(ldfRelocateFile);
                restore.ReplaceDatabase = true;
                restore.NoRecovery = false;
                restore.PercentComplete += CompletionStatusInPercent;

                // Restaura base de datos
                sb.AppendLine(string.Format("Restaura base de datos {0}", databaseName));
                dbServer.KillAllProcesses(databaseName);
                restore.SqlRestore(dbServer);
                result = true;
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }

                sb.AppendLine(string.Format("Ocurrió un error: {0}", messageError));
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }

                sb.AppendLine(string.Format("Ocurrió un error: {0}", messageError));
            }
            finally
            {
                sb.AppendLine();
                string logDirectory = @"C:\Compac\ComercialSP\bin\Wrapper_SmoToolsLog.txt";

                File.AppendAllText(logDirectory, sb.ToString(), Encoding.UTF8);
            }

            return result;
        }

        /// <summary>
        /// Método que crea el esquema de base de datos
        /// </summary>
        /// <param name="accessDbPath">Ruta de archivo MDB origen</param>
        /// <param name="serverName">Instancia de creación</param>
        /// <param name="databaseName">Base de datos a crear</param>
        /// <param name="user">Usuario de conexión</param>
        /// <param name="password">Contraseña de conexión</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si la operación termina correctamente</returns>
        private bool CreateDatabaseSchema(string accessDbPath, string serverName, string databaseName, string user, string password, string workingDirectory, out string messageError)
        {
            messageError = null;

            // Lanza evento de avance
            if (OnProgressUpdateEvent != null)
            {
                OnProgressUpdateEvent("Creando base de datos", 40, "Probando conexión a base de datos origen", 20);
            }

            // Verifica si operación debe cancelarse
            if (OnCheckCancel())
            {
                return false;
            }

            // Configura conexión de MS-Access
            _msAccess.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + accessDbPath + ";OLE DB SERVICES=0;Persist Security Info=False;";

            // Prueba conexión a MS-Access
            if (!_msAccess.TestConnection(out messageError))
            {
                return false;
            }

            // Comparación de estructura de bases de datos de sistema
            if (!string.IsNullOrEmpty(_databaseModelPath))
            {
                _msAccess.DatabaseModelPath = _databaseModelPath;
                if (!_msAccess.MsAccessDatabasesAreSynchronized(out messageError))
                {
                    return false;
                }
            }

            // Lanza evento de avance
            if (OnProgressUpdateEvent != null)
            {
                OnProgressUpdateEvent("Creando base de datos", 50, "Probando conexión a base de datos destino", 25);
            }

            // Verifica si operación debe cancelarse
            if (OnCheckCancel())
            {
                return false;
            }

            // Configura conexión de MS-SQL
            StringConnections stringConnections = new StringConnections();
            _msSql.ConnectionString = stringConnections.Create(serverName, databaseName, user, password);
            _msSql.DatabaseName = databaseName;
            _msSql.ApplicationPath = workingDirectory;

            // Prueba conexión a MS-SQL
            if (!_msSql.TestConnection(out messageError))
            {
                return false;
            }

            // Lanza evento de avance
            if (OnProgressUpdateEvent != null)
            {
                OnProgressUpdateEvent("Creando base de datos", 60, "Obteniendo estructura de la base de datos origen", 30);
            }
            
            // Verifica si operación debe cancelarse
            if (OnCheckCancel())
            {
                return false;
            }

            // Recupera estructura de base de datos
            _msAccess.GetDatabaseSchema(out messageError);
            if (!string.IsNullOrEmpty(messageError))
            {
                return false;
            }
            
            // Lanza evento de avance
            if (OnProgressUpdateEvent != null)
            {
                OnProgressUpdateEvent("Creando base de datos", 70, "Generando estructura de la base de datos destino", 50);
            }

            // Verifica si operación debe cancelarse
            if (OnCheckCancel())
            {
                return false;
            }

            // Genera esquema de base de datos
            if (!_msSql.CreateSqlSchema(_msAccess, out messageError))
            {
                // Verifica si operación debe cancelarse
                if (OnCheckCancel())
                {
                    return false;
                }

                if (_logger != null)
                {
                    _logger.LogMessageToFile(messageError);
                }

                return false;
            }

            return true;
        }
        
        /// <summary>
        /// Método que obtiene las instancias existentes en la máquina
        /// </summary>
        /// <returns>Array con la lista de instancias existentes en el equipo</returns>
        public string[] GetAvailableSqlInstances()
        {
            StringBuilder sb = new StringBuilder();
            List<string> sqlInstances = new List<string>();
            DataTable dataSource = new DataTable();
            
            try
            {
                // Rango de versiones de SQL Server admitidas (mínima y máxima)
                Version banderaDeteccion1 = new Version("13.0.1601.5");
                Version banderaDeteccion2 = new Version("16.0.4210.1");

                // Detecta instancias de SQL Server instaladas
                sb.AppendLine("Obtiene lista de instancias disponibles local (1er. intento)");
                dataSource = SmoApplication.EnumAvailableSqlServers(false);
                // Válida si no encuentra registro de instancia(s) de SQL Server, repite proceso
                if (dataSource.Rows.Count <= 0)
                {
                    sb.AppendLine("Obtiene lista de instancias disponibles local (2do. intento)");
                    dataSource = SmoApplication.EnumAvailableSqlServers(false);
                }
                
                // Válida si se encontraron instancias
                if (dataSource.Rows.Count > 0)
                {
                    sb.AppendLine("Recorriendo lista de instancias disponibles");
                    // Carga la lista de instancias en columna Server
                    foreach (DataRow dataRow in dataSource.Rows)
                    {
                        if (dataRow["Version"] != null &&
                            !string.IsNullOrEmpty(dataRow["Version"].ToString().Trim()) &&
                            new Version(dataRow["Version"].ToString().Trim()).CompareTo(banderaDeteccion1) >= 0 &&
                            new Version(dataRow["Version"].ToString().Trim()).CompareTo(banderaDeteccion2) <= 0)
                        {
                            if (string.IsNullOrEmpty(dataRow["Instance"].ToString()))
                            {
                                // Instancia MSSQLSERVER
                                sb.AppendLine(string.Format("Instancia disponible: {0}", dataRow["Server"].ToString()));
                                sqlInstances.Add(dataRow["Server"].ToString());
                            }
                            else
                            {
                                // Instancias custom
                                sb.AppendLine(string.Format("Instancia disponible: {0}\\{1}", dataRow["Server"], dataRow["Instance"]));
                                sqlInstances.Add(string.Format("{0}\\{1}", dataRow["Server"], dataRow["Instance"]));
                            }
                        }
                    }
                }
                else
                {
                    // Detección de instancias a través de "WELROFEN.DetectSqlTool.Special.exe"
                    if (!File.Exists(@"WELROFEN.DetectSqlTool.Special.exe"))
                    {
                        throw new Exception("Archivo WELROFEN.DetectSqlTool.Special.exe no existe");
                    }

                    System.Diagnostics.Process process = new System.Diagnostics.Process
                    {
                        StartInfo = new System.Diagnostics.ProcessStartInfo
                        {
                            FileName = "WELROFEN.DetectSqlTool.Special.exe",
                            UseShellExecute = false,
                            RedirectStandardOutput = true,
                            CreateNoWindow = true
                        }
                    };
                    process.Start();
                    process.WaitForExit();

                    string lineFromExe = null;
                    while (!process.StandardOutput.EndOfStream)
                    {
                        lineFromExe = process.StandardOutput.ReadLine();

                        if (lineFromExe.Equals("No hay servidores SQL"))
                            break;

                        var instances = lineFromExe.Split('|');
                        foreach (var instance in instances)
                            sqlInstances.Add(instance);
                    }
                }

                // Validación de servidores SQL Server encontrados
                if (!(sqlInstances.Count > 0))
                {
                    sb.AppendLine("No se encontraron instancias disponibles de SQL Server");
                }
            }
            catch (Exception e)
            {
                string messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }

                sb.AppendLine(string.Format("Ocurrió un error: {0}", messageError));
            }
            finally
            {
                sb.AppendLine();
                string logDirectory = @"C:\Compac\ComercialSP\bin\Wrapper_SmoToolsLog.txt";
                if (File.Exists(logDirectory) && File.GetLastAccessTime(logDirectory).ToString("dd/MM/yyyy") != DateTime.Now.ToString("dd/MM/yyyy"))
                {
                    File.Delete(logDirectory);
                }

                File.AppendAllText(logDirectory, sb.ToString(), Encoding.UTF8);
            }

            return sqlInstances.ToArray();
        }
        
        /// <summary>
        /// Método que monta la base de datos especificada
        /// </summary>
        /// <param name="serverName">Nombre de la instancia</param>
        /// <param name="databaseName">Nombre de la base de datos</param>
        /// <param name="mdfFilePath">Ruta de archivo MDF</param>
        /// <param name="ldfFilePath">Ruta de archivo LDF</param>
        /// <param name="user">Usuario de conexión</param>
        /// <param name="password">Contraseña de conexión</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si la montura es exitosa</returns>
        public bool AttachDatabase(string serverName, string databaseName, string mdfFilePath, string ldfFilePath, string user, string password, out string messageError)
        {
            messageError = null;
            bool result = false;

            try
            {
                // Arreglo de archivos de montura
                StringCollection filesToAttach = new StringCollection();

                // Instancia de SQL Server
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);

                // Valida que la versión del SQL Server permita montar el *.mdf
                if(dbServer.Information.Version != null)
                {
                    Version serverVersion = new Version(dbServer.Information.Version.Major, dbServer.Information.Version.Minor);
                    Version mdfFileVersion = CheckMdfFileVersion(mdfFilePath, out messageError);

                    if (!string.IsNullOrEmpty(messageError))
                    {
                        return false;
                    }

                    if (serverVersion < mdfFileVersion)
                    {
                        messageError = "El archivo MDF no puede montarse en una versión inferior de SQL Server.";
                        return false;
                    }
                }
                else
                {
                    messageError = "No se pudo determinar la versión de instancia SQL destino.";
                    return false;
                }

                // Otorga permisos a directorio local
                if (!GrantAccess(mdfFilePath, out messageError))
                {
                    throw new Exception(string.Format("Error en asignación de permisos en {0} - {1}", mdfFilePath, messageError));
                }

                // Otorga permisos a directorio local
                if (!GrantAccess(ldfFilePath, out messageError))
                {
                    throw new Exception(string.Format("Error en asignación de permisos en {0} - {1}", ldfFilePath, messageError));
                }

                // Arma arreglo de archivos
                filesToAttach.Add(mdfFilePath);
                filesToAttach.Add(ldfFilePath);

                // Monta base de datos
                dbServer.AttachDatabase(databaseName, filesToAttach);

                result = true;
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }

            return result;
        }
        
        /// <summary>
        /// Método que prueba la conexión a SQL Server
        /// </summary>
        /// <param name="serverName">Instancia de conexión</param>
        /// <param name="user">Usuario</param>
        /// <param name="password">Contraseña</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si la conexión se establece correctamente</returns>
        public bool TestConnection(string serverName, string user, string password, out string messageError)
        {
            messageError = null;
            bool result = false;

            try
            {
                // Instancia de SQL Server
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);

                if (dbServer.Information.Version != null)
                {
                    result = true;
                }
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }

            return result;
        }
        
        /// <summary>
        /// Método que valida la versión de MDF
        /// </summary>
        /// <param name="mdfFileName">Ruta del archivo mdf</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>Versión de SQL Server</returns>
        private Version CheckMdfFileVersion(string mdfFileName, out string messageError)
        {
            messageError = null;

            // Valida existencia de archivo *.mdf
            if (!File.Exists(mdfFileName))
            {
                messageError = "Archivo MDF no existe.";
                return null;
            }

            /* Versiones de SQL Server definidas
                957 = SQL Server 2022
                904 = SQL Server 2019
                869 = SQL Server 2017
                852 = SQL Server 2016
                782 = SQL Server 2014
                706 = SQL Server 2012
                661/660 = SQL Server 2008 R2
            */
            Version sqlVersion = null;
            try
            {
                // Deserializa la estructura de mdf para obtener índice de versión
                short sqlServerMdfVersion;
                using (FileStream fs = new FileStream(mdfFileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    // Información de MDF de forma binaria
                    BinaryReader br = new BinaryReader(fs);
                    
                    // Versión de base de datos en offset 73828 a 73830
                    br.ReadBytes(73828);
                    sqlServerMdfVersion = br.ReadInt16();
                }

                // Se obtiene el valor decimal 16 bits en dos bytes que se reflejan de derecha a izquierda en el editor hexadecimal a pesar de que en el toolbar indique lo contrario
                switch (sqlServerMdfVersion)
                {
                    case 957:
                        sqlVersion = new Version(16, 0);
                        break;
                    case 904:
                        sqlVersion = new Version(15, 0);
                        break;
                    case 869:
                        sqlVersion = new Version(14, 0);
                        break;
                    case 852:
                        sqlVersion = new Version(13, 0);
                        break;
                    case 782:
                        sqlVersion = new Version(12, 0);
                        break;
                    case 706:
                        sqlVersion = new Version(11, 0);
                        break;
                    case 661:
                    case 660:
                        sqlVersion = new Version(10, 50);
                        break;
                    default:
                        throw new Exception("No es posible determinar la versión del archivo MDF.");
                }

            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }

            return sqlVersion;
        }

        /// <summary>
        /// Método que obtiene las bases de datos de una instancia
        /// </summary>
        /// <param name="serverName">Instancia</param>
        /// <param name="user">Usuario</param>
        /// <param name="password">Contraseña</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>Array con los nombres de las base de datos</returns>
        public string[] GetAvailableDatabasesInInstance(string serverName, string user, string password, out string messageError)
        {
            messageError = null;
            List<string> databases = new List<string>();

            try
            {
                // Carga las bases de datos de la instancia actual SQL Server
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);

                // Excluye bases de datos de sistema
                dbServer.SetDefaultInitFields(typeof(Database), new string[] { "IsSystemObject" });

                foreach (Database db in dbServer.Databases)
                {
                     if (!db.IsSystemObject)
                     {
                         databases.Add(db.Name);
                     }
                }
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
                return null;
            }
            catch (Exception e)
            {
                if (e.HResult == -2146233087 && e.InnerException != null && e.InnerException.HResult == -2146232060)
                {
                    messageError = string.Format("Error de conexión a SQL Server, contraseña de usuario '{0}' incorrecta", user);
                }
                else
                {
                    messageError = e.Message;
                    if (e.InnerException != null)
                    {
                        messageError += " - " + e.InnerException.Message;
                    }
                }
                return null;
            }

            return databases.ToArray();
        }

        /// <summary>
        /// Método que verifica si la instancia de SQL a buscar es local
        /// </summary>
        /// <param name="serverName">Instancia de SQL a buscar</param>
        /// <returns>true si la instancia existe localmente</returns>
        private bool SqlInstanceIsLocal(string serverName)
        {
            StringBuilder sb = new StringBuilder();
            bool result = false;
            DataTable dataSource = new DataTable();

            try
            {
                // Detecta instancias de SQL Server instaladas
                sb.AppendLine("Obtiene lista de instancias disponibles local (1er. intento)");
                dataSource = SmoApplication.EnumAvailableSqlServers(true);
                // Válida si no encuentra registro de instancia(s) de SQL Server, repite proceso
                if (dataSource.Rows.Count <= 0)
                {
                    sb.AppendLine("Obtiene lista de instancias disponibles local (2do. intento)");
                    dataSource = SmoApplication.EnumAvailableSqlServers(true);
                }
                
                // Recorre las instancias
                sb.AppendLine("Obtiene lista de instancias disponibles");
                if (dataSource.Rows.Count > 0)
                {
                    sb.AppendLine("Recorriendo lista de instancias disponibles");
                    foreach (DataRow f in dataSource.Rows)
                    {
                        string serverInstance = string.IsNullOrEmpty(f["Instance"].ToString()) ? f["Server"].ToString() : string.Format("{0}\\{1}", f["Server"], f["Instance"]);
                        sb.AppendLine(string.Format("Instancia disponible: {0}", serverInstance));

                        if (serverInstance.Equals(serverName))
                        {
                            sb.AppendLine(string.Format("Instancia {0} encontrada", serverName));
                            result = true;
                            break;
                        }
                    }
                }
                else
                {
                    // Obtiene la lista de servidores registrados usando WMI
                    ManagedComputer managedComputer = new ManagedComputer();
                    managedComputer.ConnectionSettings.ProviderArchitecture = Environment.Is64BitOperatingSystem ? ProviderArchitecture.Use64bit : ProviderArchitecture.Use32bit;
                    
                    sb.AppendLine("Recorriendo lista de instancias disponibles");
                    foreach (ServerInstance f in managedComputer.ServerInstances)
                    {
                        string serverInstance = f.Name.Equals("MSSQLSERVER") ? f.Parent.Name : string.Format("{0}\\{1}", f.Parent.Name, f.Name);
                        sb.AppendLine(string.Format("Instancia disponible: {0}", serverInstance));

                        if (serverInstance.Equals(serverName))
                        {
                            sb.AppendLine(string.Format("Instancia {0} encontrada", serverName));
                            result = true;
                            break;
                        }
                    }
                }

                if (!result)
                {
                    sb.AppendLine(string.Format("La instancia {0} no fue encontrada", serverName));
                }
            }
            catch (Exception e)
            {
                string messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }

                sb.AppendLine(string.Format("Ocurrió un error: {0}", messageError));
            }
            finally
            {
                sb.AppendLine();
                string logDirectory = @"C:\Compac\ComercialSP\bin\Wrapper_SmoToolsLog.txt";
                if (File.Exists(logDirectory) && File.GetLastAccessTime(logDirectory).ToString("dd/MM/yyyy") != DateTime.Now.ToString("dd/MM/yyyy"))
                {
                    File.Delete(logDirectory);
                }

                File.AppendAllText(logDirectory, sb.ToString(), Encoding.UTF8);
            }

            return result;
        }

        /// <summary>
        /// Método que otorga permisos sobre directorios a las cuentas que corren como servicio (NT AUTHORITY\SERVICE), como la de SQL Server
        /// </summary>
        /// <param name="fullPath">Ruta completa del directorio a verificar</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>true si los permisos fueron otorgados sobre directorio</returns>
        private bool GrantAccess(string fullPath, out string messageError)
        {
            messageError = null;
            bool result = false;

            try
            {
                // Obtiene directorio
                DirectoryInfo directoryInfo = new DirectoryInfo(fullPath);
                DirectorySecurity directorySecurity = directoryInfo.GetAccessControl();
                                
                // Realiza asignación de permisos a las cuentas de servicio
                directorySecurity.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.ServiceSid, null), FileSystemRights.FullControl, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow));
                
                // Actualiza permisos en directorio
                directoryInfo.SetAccessControl(directorySecurity);

                result = true;
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }

            return result;
        }

        /// <summary>
        /// Método que obtiene las instancias existentes en la máquina
        /// </summary>
        /// <returns>Lista con la lista de instancias existentes en el equipo</returns>
        private string[] GetAvailableLocalSqlInstances()
        {
            StringBuilder sb = new StringBuilder();
            string messageError = null;
            List<string> sqlInstances = new List<string>();

            try
            {
                // Obtiene la lista de servidores registrados usando WMI
                ManagedComputer managedComputer = new ManagedComputer();
                managedComputer.ConnectionSettings.ProviderArchitecture = Environment.Is64BitOperatingSystem ? ProviderArchitecture.Use64bit : ProviderArchitecture.Use32bit;
                
                sb.AppendLine("Recorriendo lista de instancias disponibles locales (SMO WMI)");
                foreach (ServerInstance serverInstance in managedComputer.ServerInstances)
                {
                    string sqlInstance = serverInstance.Name.Equals("MSSQLSERVER") ? serverInstance.Parent.Name : string.Format("{0}\\{1}", serverInstance.Parent.Name, serverInstance.Name);
                    sb.AppendLine(string.Format("Instancia disponible: {0}", sqlInstance));
                    sqlInstances.Add(sqlInstance);
                }
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }

                sb.AppendLine(string.Format("Ocurrió un error: {0}", messageError));
            }
            finally
            {
                sb.AppendLine();
                string logDirectory = @"C:\Compac\ComercialSP\bin\Wrapper_SmoToolsLog.txt";
                if (File.Exists(logDirectory) && File.GetLastAccessTime(logDirectory).ToString("dd/MM/yyyy") != DateTime.Now.ToString("dd/MM/yyyy"))
                {
                    File.Delete(logDirectory);
                }

                File.AppendAllText(logDirectory, sb.ToString(), Encoding.UTF8);
            }

            return sqlInstances.ToArray();
        }

        /// <summary>
        /// Método que reindexa una base de datos en SQL server
        /// </summary>
        /// <param name="serverName">Instancia</param>
        /// <param name="databaseName">Base de datos</param>
        /// <param name="user">Usuario</param>
        /// <param name="password">Contraseña</param>
        /// <param name="messageError">Mensaje de error generado por la operación</param>
        /// <returns>True si operación se ejecutó exitosamente</returns>
        public bool ReindexDatabase(string serverName, string databaseName, string user, string password, out string messageError)
        {
            messageError = null;
            bool result = false;

            try
            {
                // Recupera base de datos
                ServerConnection serverConnection = new ServerConnection(serverName, user, password);
                Server dbServer = new Server(serverConnection);
                Database database = dbServer.Databases[databaseName];

                // Reindexa base de datos
                database.ExecuteNonQuery("EXEC usp_britevex_comercial_ReindexDatabase");

                result = true;
            }
            catch (SqlServerManagementException e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }
            catch (Exception e)
            {
                messageError = e.Message;
                if (e.InnerException != null)
                {
                    messageError += " - " + e.InnerException.Message;
                }
            }

            return result;
        }
    }
}
