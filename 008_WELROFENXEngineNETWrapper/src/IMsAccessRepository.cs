/*
 * Contract for an Access database repository. It holds connection and model-path settings, schema
 * dictionaries, and lists of queries and procedures. It also offers a connection test, schema
 * loading, view definition lookup and a synchronization check, all reporting errors through out
 * parameters.
 */
using System.Collections.Generic;
using WELROFEN.XEngineNETWrapper.Entities;

namespace WELROFEN.XEngineNETWrapper
{
    public interface IMsAccessRepository
    {
        string ConnectionString { get; set; }
        string DatabaseModelPath { get; set; }
        /// <summary>
        /// Nested three levels deep by string keys, with a string-to-string map at the innermost
        /// level.
        /// </summary>
        Dictionary<string, Dictionary<string, Dictionary<string, string>>> TablesFieldsDictionary { get; }
        Dictionary<string, List<TableIndex>> TablesIndexesDictionary { get; }
        List<string> QueriesList { get; }
        List<string> ProceduresList { get; }
        bool TestConnection(out string messageError);
        void GetDatabaseSchema(out string messageError);
        ViewFunctionDefinition GetViewFunctionDefinition(string viewFunctionName, out string messageError);
        bool MsAccessDatabasesAreSynchronized(out string messageError);
    }
}
