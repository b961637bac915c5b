/*
 * A named query together with the names of the queries it depends on.
 */
using System.Collections.Generic;

namespace WELROFEN.XEngineNETWrapper.Entities
{
    public class Query
    {
        public string Name { get; set; }
        public List<string> DependsOn { get; set; }
    }
}
