// Stand-in for the SSIS data flow engine's managed component API (Microsoft.SqlServer.Dts.Pipeline:
// PipelineComponent, PipelineBuffer, DtsPipelineComponentAttribute), which can't be had here. The
// host (the data flow engine; here a test or the README's example) sets ComponentMetaData and
// BufferManager, then calls the component's methods in the engine's order.
using System;
using System.Collections.Generic;
using Microsoft.SqlServer.Dts.Pipeline.Wrapper;

namespace Microsoft.SqlServer.Dts.Pipeline
{
    public enum ComponentType
    {
        DestinationAdapter
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class DtsPipelineComponentAttribute : Attribute
    {
        public string DisplayName { get; set; }
        public ComponentType ComponentType { get; set; }
        public string IconResource { get; set; }
    }

    public class PipelineComponent
    {
        public IDTSComponentMetaData100 ComponentMetaData { get; set; }
        public IDTSBufferManager100 BufferManager { get; set; }

        public virtual void ProvideComponentProperties()
        {
        }

        public void RemoveAllInputsOutputsAndCustomProperties()
        {
            ComponentMetaData.InputCollection.RemoveAll();
            ComponentMetaData.CustomPropertyCollection.RemoveAll();
        }

        public virtual void AcquireConnections(object transaction)
        {
        }

        public virtual DTSValidationStatus Validate()
        {
            return DTSValidationStatus.VS_ISVALID;
        }

        public virtual void ReleaseConnections()
        {
        }

        public virtual void PreExecute()
        {
        }

        public virtual void ProcessInput(int inputID, PipelineBuffer buffer)
        {
        }

        public virtual void PostExecute()
        {
        }
    }

    /// <summary>The rows of one buffer; the host makes it from rows of values in column order.</summary>
    public class PipelineBuffer
    {
        private readonly List<object[]> mRows;
        private int mCurrent = -1;

        public PipelineBuffer(IEnumerable<object[]> rows)
        {
            mRows = new List<object[]>(rows);
        }

        public bool NextRow()
        {
            mCurrent++;
            return mCurrent < mRows.Count;
        }

        private object Value(int columnIndex)
        {
            return mRows[mCurrent][columnIndex];
        }

        public bool IsNull(int columnIndex) { return Value(columnIndex) == null || Value(columnIndex) is DBNull; }
        public bool GetBoolean(int columnIndex) { return (bool)Value(columnIndex); }
        public byte GetByte(int columnIndex) { return (byte)Value(columnIndex); }
        public sbyte GetSByte(int columnIndex) { return (sbyte)Value(columnIndex); }
        public short GetInt16(int columnIndex) { return (short)Value(columnIndex); }
        public ushort GetUInt16(int columnIndex) { return (ushort)Value(columnIndex); }
        public int GetInt32(int columnIndex) { return (int)Value(columnIndex); }
        public uint GetUInt32(int columnIndex) { return (uint)Value(columnIndex); }
        public long GetInt64(int columnIndex) { return (long)Value(columnIndex); }
        public ulong GetUInt64(int columnIndex) { return (ulong)Value(columnIndex); }
        public float GetSingle(int columnIndex) { return (float)Value(columnIndex); }
        public double GetDouble(int columnIndex) { return (double)Value(columnIndex); }
        public decimal GetDecimal(int columnIndex) { return (decimal)Value(columnIndex); }
        public Guid GetGuid(int columnIndex) { return (Guid)Value(columnIndex); }
        public DateTime GetDate(int columnIndex) { return (DateTime)Value(columnIndex); }
        public TimeSpan GetTime(int columnIndex) { return (TimeSpan)Value(columnIndex); }
        public DateTime GetDateTime(int columnIndex) { return (DateTime)Value(columnIndex); }
        public DateTimeOffset GetDateTimeOffset(int columnIndex) { return (DateTimeOffset)Value(columnIndex); }
        public byte[] GetBytes(int columnIndex) { return (byte[])Value(columnIndex); }
        public string GetString(int columnIndex) { return (string)Value(columnIndex); }
        public uint GetBlobLength(int columnIndex) { return (uint)((byte[])Value(columnIndex)).Length; }

        public byte[] GetBlobData(int columnIndex, int offset, int count)
        {
            byte[] data = new byte[count];
            Array.Copy((byte[])Value(columnIndex), offset, data, 0, count);
            return data;
        }
    }
}
