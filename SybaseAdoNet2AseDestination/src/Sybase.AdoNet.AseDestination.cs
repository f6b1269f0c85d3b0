/*
 * Copies rows arriving from an SSIS data flow into an ASE table through bulk copy. At design time
 * it sets up one input, one runtime connection and one TableName property, and Validate checks
 * that the property is filled in. At run time the calls come in order. AcquireConnections opens
 * the AseConnection. PreExecute builds a DataTable whose columns match the input and records each
 * column's buffer index. ProcessInput fills that table from each buffer, bulk-copies it and clears
 * it. ReleaseConnections closes the connection. The fields carry this state from one call to the
 * next.
 */
namespace Sybase.AdoNet2.AseDestination
{
    using System; 
    using System.Data; 
    using System.Data.SqlClient; 
    using Microsoft.SqlServer.Dts.Pipeline; 
    using Microsoft.SqlServer.Dts.Pipeline.Wrapper; 
    using Microsoft.SqlServer.Dts.Runtime.Wrapper; 
    using Sybase.Data.AseClient;

     
    [Microsoft.SqlServer.Dts.Pipeline.DtsPipelineComponent(DisplayName="Sybase  AdoNet AseDestination", ComponentType=ComponentType.DestinationAdapter, IconResource="Sybase.AdoNet2.AseDestination.Sybase.AdoNet.AseDestination.ico")]  
	
	public class BatchDestination : PipelineComponent
		{
 
        /// <summary>
        /// Opened in AcquireConnections, reused by every bulk copy in ProcessInput, and closed in
        /// ReleaseConnections.
        /// </summary>
        private AseConnection _sybConn;
        /// <summary>
        /// Its columns follow the same order as _inputCols, so row arrays line up by position. It
        /// holds only the current buffer's rows, because it is cleared after each write.
        /// </summary>
        private DataTable _dt;
        /// <summary>
        /// Holds one entry per input column, in input-collection order, pairing the SSIS type with
        /// the column's index in the pipeline buffer.
        /// </summary>
        private InputColumn[] _inputCols;

       


        /// <summary>
        /// The RemoveAll calls reset the metadata, so calling this again still leaves exactly one
        /// input, one connection and one property.
        /// </summary>
        public override void ProvideComponentProperties() 
			{
			base.ProvideComponentProperties();
 
			base.RemoveAllInputsOutputsAndCustomProperties();
			base.ComponentMetaData.RuntimeConnectionCollection.RemoveAll();
 
			// Add our input
			IDTSInput100 input = base.ComponentMetaData.InputCollection.New();
			input.Name = "Input";
			// Marks the input as having side effects, so the engine keeps the component even
			// though it has no outputs feeding anything downstream.
			input.HasSideEffects = true;
 
			// Add our connection
			IDTSRuntimeConnection100 connection = base.ComponentMetaData.RuntimeConnectionCollection.New();
			connection.Name = "AseConnection";
			connection.Description = "ADO.NET Connection to ASE";
 
			// Add our properties
			IDTSCustomProperty100 destTable = base.ComponentMetaData.CustomPropertyCollection.New();
			// The other methods read this property by index 0, not by name, so it must stay first
			// in the collection.
			destTable.Name = "TableName";
			destTable.Description = "Destination table";
			destTable.Value = string.Empty;
        }

        public override void AcquireConnections(object transaction)
        {

            // Get Connection Manager
			Microsoft.SqlServer.Dts.Runtime.ConnectionManager connMgr = Microsoft.SqlServer.Dts.Runtime.DtsConvert.GetWrapper(base.ComponentMetaData.RuntimeConnectionCollection[0].ConnectionManager);
 
			// Only an ADO.NET connection manager is accepted here; any other kind raises an error.
			ConnectionManagerAdoNet adoConn = connMgr.InnerObject as ConnectionManagerAdoNet;
			if (adoConn == null) 
			{
				bool cancel = false;
				base.ComponentMetaData.FireError(0, base.ComponentMetaData.Name, "The ConnectionManager " + connMgr.Name + " is not an ADO.NET connection.", string.Empty, 0, out cancel);
			}

            // The connection is opened here, so it is ready before PreExecute and ProcessInput
            // run.
            this._sybConn = adoConn.AcquireConnection(transaction) as AseConnection;
            this._sybConn.Open();
    
        }


        public override DTSValidationStatus Validate()
        {

           
			// A blank table name fails validation with VS_ISBROKEN, which stops the package before
			// execution.
			if((base.ComponentMetaData.CustomPropertyCollection[0].Value).ToString()== string.Empty) 
			{
				bool cancel = false;
				base.ComponentMetaData.FireError(0, base.ComponentMetaData.Name, "Destination table name is missing.", string.Empty, 0, out cancel);
				return DTSValidationStatus.VS_ISBROKEN;
			}

            return DTSValidationStatus.VS_ISVALID;
        }

        public override void ReleaseConnections()
        {

           
            // This guard allows release when the connection was never acquired or is already
            // closed.
            if(this._sybConn != null && this._sybConn.State != ConnectionState.Closed ) 
            {
                this._sybConn.Close();
            }

        }

        public override void PreExecute()
        {

			// The DataTable is named after the destination table; its columns are added below in
			// input order.
			this._dt = new DataTable((base.ComponentMetaData.CustomPropertyCollection[0].Value).ToString());
			IDTSInput100 input = base.ComponentMetaData.InputCollection[0];

            
			this._inputCols = new InputColumn[input.InputColumnCollection.Count];
			
            int count = 0;
			foreach(IDTSInputColumn100 col in input.InputColumnCollection)
			{
				// The lineage ID is turned into a buffer column index once here, so ProcessInput
				// does no lookups per row.
				this._inputCols[count] = new InputColumn(col.DataType, BufferManager.FindColumnByLineageID(input.Buffer, col.LineageID));
				// The column's .NET type comes from GetNetDataType; for example, DT_I4 becomes an
				// int column.
				this._dt.Columns.Add(col.Name, GetNetDataType(col));

				count++;
			}

        }
 
		/// <summary>
		/// Runs once per pipeline buffer. Each call sends that buffer's rows in a single bulk copy,
		/// so there is one server write per buffer.
		/// </summary>
		public override void ProcessInput(int inputID, PipelineBuffer buffer)
        {

			while (buffer.NextRow())
			{
				// Values are placed by position, matching the order in which PreExecute added the
				// columns.
				object[] row = new object[this._dt.Columns.Count];
				int count = 0;

				foreach(InputColumn col in this._inputCols)
				{
					row[count] = GetBufferColumnValue(buffer, col);
					count++;
				}

				this._dt.Rows.Add(row);
			}
            // Push data to ASE
            using (AseBulkCopy bulk = new AseBulkCopy(this._sybConn))
			{
				bulk.DestinationTableName = (base.ComponentMetaData.CustomPropertyCollection[0].Value).ToString();
				try
				{
					bulk.WriteToServer(this._dt);
				}
				catch (Exception e)
				{
					Console.WriteLine(e.Message);
					Console.WriteLine(e.StackTrace);
					throw;
				}
			}
			
			//Update
			base.ComponentMetaData.IncrementPipelinePerfCounter(103u, Convert.ToUInt32( this._dt.Rows.Count));

			// Clearing the rows keeps the next buffer's write from sending these rows again.
			this._dt.Rows.Clear();
        }
 

		#region Internal

 		/// <summary>
 		/// Picks the DataTable column type for an SSIS type. Types not listed, such as DT_STR,
 		/// DT_WSTR, DT_TEXT and DT_NTEXT, fall through to string.
 		/// </summary>
 		private static System.Type GetNetDataType(IDTSInputColumn100 col)
		{

			switch(col.DataType)
			{
				case DataType.DT_BOOL:
					return typeof(bool);

				// One- and two-byte signed integers both become short, and unsigned widths up to
				// four bytes become uint.
				case DataType.DT_I2:
				case DataType.DT_I1:
					return typeof(short);

				case DataType.DT_I4:
					return typeof(int);

				case DataType.DT_I8:
					return typeof(long);

				case DataType.DT_R4:
					return typeof(float);

				case DataType.DT_UI1:
				case DataType.DT_UI2:
				case DataType.DT_UI4:
					return typeof(uint);

				case DataType.DT_UI8:
					return typeof(ulong);

				case DataType.DT_CY:
				case DataType.DT_DECIMAL:
				case DataType.DT_NUMERIC:
					return typeof(decimal);

				case DataType.DT_DATE:
				case DataType.DT_DBDATE:
				case DataType.DT_DBTIMESTAMP:
				case DataType.DT_DBTIMESTAMP2:
					return typeof(DateTime);

				case DataType.DT_DBTIME:
				case DataType.DT_DBTIME2:
					return typeof(DateTime);

				case DataType.DT_DBTIMESTAMPOFFSET:
					return typeof(DateTimeOffset);

				case DataType.DT_R8:
					return typeof(double);

				case DataType.DT_GUID:
					return typeof(Guid);

				case DataType.DT_BYTES:
				case DataType.DT_IMAGE:
					return typeof(byte[]);

				default:
					return typeof(string);
			}

		}

		/// <summary>
		/// Reads one cell through the typed getter that matches the column's SSIS type, at the
		/// index saved in PreExecute.
		/// </summary>
		private static object GetBufferColumnValue(PipelineBuffer buffer, InputColumn inputCol)
		{
			// For a null cell, the decimal, numeric and currency types return 0; every other type
			// returns null.
			if(buffer.IsNull(inputCol.BufferIdx))
			{
				switch(inputCol.ColumnType)
				{
					case DataType.DT_CY:
					case DataType.DT_DECIMAL:
					case DataType.DT_NUMERIC:
						return 0;
				}

				return null;
			}

			switch(inputCol.ColumnType)
			{
				case DataType.DT_CY:
				case DataType.DT_DECIMAL:
				case DataType.DT_NUMERIC:
					return buffer.GetDecimal(inputCol.BufferIdx);

				case DataType.DT_I2:
					return buffer.GetInt16(inputCol.BufferIdx);

				case DataType.DT_UI2:
					return buffer.GetUInt16(inputCol.BufferIdx);

				case DataType.DT_I4:
					return buffer.GetInt32(inputCol.BufferIdx);

				case DataType.DT_I8:
					return buffer.GetInt64(inputCol.BufferIdx);

				case DataType.DT_R4:
					return buffer.GetSingle(inputCol.BufferIdx);

				case DataType.DT_R8:
					return buffer.GetDouble(inputCol.BufferIdx);

				case DataType.DT_GUID:
					return buffer.GetGuid(inputCol.BufferIdx);

				case DataType.DT_DBDATE:
					return buffer.GetDate(inputCol.BufferIdx);

				case DataType.DT_DBTIME:
				case DataType.DT_DBTIME2:
					// A time-only value has no date part, so it is added to DateTime.MinValue; a
					// time of 13:30 becomes the first day of year 1 at 13:30.
					return DateTime.MinValue.Add(buffer.GetTime(inputCol.BufferIdx));

				case DataType.DT_DATE:
				case DataType.DT_FILETIME:
				case DataType.DT_DBTIMESTAMP:
				case DataType.DT_DBTIMESTAMP2:
					return buffer.GetDateTime(inputCol.BufferIdx);

				case DataType.DT_DBTIMESTAMPOFFSET:
					return buffer.GetDateTimeOffset(inputCol.BufferIdx);

				case DataType.DT_I1:
					return buffer.GetSByte(inputCol.BufferIdx);

				case DataType.DT_UI1:
					return buffer.GetByte(inputCol.BufferIdx);

				case DataType.DT_UI4:
					return buffer.GetUInt32(inputCol.BufferIdx);

				case DataType.DT_UI8:
					return buffer.GetUInt64(inputCol.BufferIdx);

				case DataType.DT_BOOL:
					return buffer.GetBoolean(inputCol.BufferIdx);

				case DataType.DT_BYTES:
					return buffer.GetBytes(inputCol.BufferIdx);

				case DataType.DT_IMAGE:
					// The whole blob is read from offset 0, with its length cast to int.
					return buffer.GetBlobData(inputCol.BufferIdx, 0, (int)buffer.GetBlobLength(inputCol.BufferIdx));

				case DataType.DT_TEXT:
					// DT_TEXT bytes are decoded with the system default code page, while DT_NTEXT
					// below is decoded as UTF-16.
					return System.Text.Encoding.Default.GetString(buffer.GetBlobData(inputCol.BufferIdx, 0, (int)buffer.GetBlobLength(inputCol.BufferIdx)));

				case DataType.DT_NTEXT:
					return System.Text.Encoding.Unicode.GetString(buffer.GetBlobData(inputCol.BufferIdx, 0, (int)buffer.GetBlobLength(inputCol.BufferIdx)));
 
				case DataType.DT_STR:
				case DataType.DT_WSTR:
					return buffer.GetString(inputCol.BufferIdx);

				// A type not listed above yields null for the cell.
				default:
					return null;
			}

		}

		#endregion

		/// <summary>
		/// An immutable pair built once per column in PreExecute and read for every row in
		/// ProcessInput.
		/// </summary>
		private class InputColumn
		{
			private DataType _type;
			private int _bufferIdx;

			public InputColumn(DataType type, int bufferIdx)
			{
				_type = type;
				_bufferIdx = bufferIdx;
			}

			public DataType ColumnType
			{
				get{return _type;}
			}

			public int BufferIdx
			{
				get{return _bufferIdx;}
			}
		}
	
    }

}
