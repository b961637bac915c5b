/*
 * Kahn's algorithm. AddVertex stores a value and returns the index that AddEdge expects. Sort
 * counts incoming edges and repeatedly emits vertices that have none left. It returns the stored
 * values in dependency order, or throws when a cycle leaves vertices unemitted.
 */
using System;
using System.Collections.Generic;

namespace WELROFEN.XEngineNETWrapper.Tools
{
    /// <summary>
    /// Orders vertices so that each comes before every vertex its edges point to.
    /// </summary>
    public class TopologicalSorter
    {
        /// <summary>
        /// Caller values are stored by insertion index; the constructor's size caps how many
        /// vertices can be added.
        /// </summary>
        private readonly int[] _vertices;
        private readonly List<int>[] _edges;
        private int _count;

        public TopologicalSorter(int size)
        {
            _vertices = new int[size];
            _edges = new List<int>[size];
        }

        public int AddVertex(int vertex)
        {
            _vertices[_count] = vertex;
            _edges[_count] = new List<int>();
            return _count++;
        }

        /// <summary>
        /// start and end are indices returned by AddVertex, not vertex values.
        /// </summary>
        public void AddEdge(int start, int end)
        {
            _edges[start].Add(end);
        }

        public int[] Sort()
        {
            // Counts incoming edges per index. A duplicate edge counts twice and is also released
            // twice, so it still sorts.
            var incoming = new int[_count];
            for (var v = 0; v < _count; v++)
                foreach (var e in _edges[v])
                    incoming[e]++;

            var ready = new Queue<int>();
            for (var v = 0; v < _count; v++)
                if (incoming[v] == 0) ready.Enqueue(v);

            var sorted = new List<int>();
            while (ready.Count > 0)
            {
                var v = ready.Dequeue();
                sorted.Add(_vertices[v]);
                foreach (var e in _edges[v])
                    if (--incoming[e] == 0) ready.Enqueue(e);
            }

            // Vertices on a cycle never drop to zero incoming edges, so fewer than _count get
            // emitted. For example, edges 0→1 and 1→0 leave both vertices at one and sorted empty.
            if (sorted.Count != _count)
                throw new InvalidOperationException("Las dependencias entre consultas forman un ciclo");
            return sorted.ToArray();
        }
    }
}
