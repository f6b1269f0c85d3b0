// Stand-in for the SSIS data flow engine's component metadata (Microsoft.SqlServer.Dts.Pipeline.
// Wrapper: IDTSComponentMetaData100, its input, column, runtime connection and custom property
// collections, IDTSBufferManager100), which can't be had here. In SSIS these are the engine's COM
// objects; here they are plain classes that the host fills.
using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.SqlServer.Dts.Runtime.Wrapper;

namespace Microsoft.SqlServer.Dts.Pipeline.Wrapper
{
    public enum DTSValidationStatus
    {
        VS_ISVALID,
        VS_ISBROKEN
    }

    /// <summary>A collection whose New() adds an item (with the next ID) and returns it.</summary>
    public class DtsCollection<T> : IEnumerable<T> where T : DtsObject, new()
    {
        private readonly List<T> mItems = new List<T>();

        public T New()
        {
            T item = new T();
            item.ID = ++DtsObject.LastID;
            mItems.Add(item);
            return item;
        }

        public void RemoveAll() { mItems.Clear(); }
        public int Count { get { return mItems.Count; } }
        public T this[int index] { get { return mItems[index]; } }
        public IEnumerator<T> GetEnumerator() { return mItems.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return mItems.GetEnumerator(); }
    }

    public class DtsObject
    {
        internal static int LastID;
        public int ID { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
    }

    public class IDTSInput100 : DtsObject
    {
        public bool HasSideEffects { get; set; }
        /// <summary>Handle of the buffer type that carries this input's rows (IDTSBufferManager100).</summary>
        public int Buffer { get; set; }
        public DtsCollection<IDTSInputColumn100> InputColumnCollection { get; } = new DtsCollection<IDTSInputColumn100>();
    }

    public class IDTSInputColumn100 : DtsObject
    {
        public DataType DataType { get; set; }
        public int LineageID { get; set; }
    }

    public class IDTSRuntimeConnection100 : DtsObject
    {
        public IDTSConnectionManager100 ConnectionManager { get; set; }
    }

    public class IDTSCustomProperty100 : DtsObject
    {
        public object Value { get; set; }
    }

    public class IDTSComponentMetaData100 : DtsObject
    {
        public DtsCollection<IDTSInput100> InputCollection { get; } = new DtsCollection<IDTSInput100>();
        public DtsCollection<IDTSRuntimeConnection100> RuntimeConnectionCollection { get; } = new DtsCollection<IDTSRuntimeConnection100>();
        public DtsCollection<IDTSCustomProperty100> CustomPropertyCollection { get; } = new DtsCollection<IDTSCustomProperty100>();
        /// <summary>The engine's performance counters (id -> sum) that the component increments.</summary>
        public Dictionary<uint, ulong> PerfCounters { get; } = new Dictionary<uint, ulong>();

        // 引擎把错误交给宿主的事件; 这里写到标准错误
        public void FireError(int errorCode, string subComponent, string description, string helpFile, int helpContext, out bool cancel)
        {
            Console.Error.WriteLine("{0}: error {1}: {2}", subComponent, errorCode, description);
            cancel = false;
        }

        public void IncrementPipelinePerfCounter(uint counterId, uint value)
        {
            ulong sum;
            PerfCounters.TryGetValue(counterId, out sum);
            PerfCounters[counterId] = sum + value;
        }
    }

    /// <summary>The engine's buffer types: each a list of lineage IDs in column order.</summary>
    public class IDTSBufferManager100
    {
        private readonly List<int[]> mBufferTypes = new List<int[]>();

        /// <summary>Host: a buffer type whose columns carry these lineage IDs; returns its handle.</summary>
        public int RegisterBufferType(int[] lineageIDs)
        {
            mBufferTypes.Add(lineageIDs);
            return mBufferTypes.Count - 1;
        }

        public int FindColumnByLineageID(int hBufferType, int lineageID)
        {
            int index = Array.IndexOf(mBufferTypes[hBufferType], lineageID);
            if (index < 0) throw new ArgumentException("No column with lineage ID " + lineageID);
            return index;
        }
    }
}
