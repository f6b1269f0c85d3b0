/*
 * Answers Visual Studio's data-object enumeration requests for an ASE connection. Each object type
 * name becomes catalog-table SQL, which is run and returned as a DataReader. EnumerateObjects
 * holds the provider connection lock for the whole request and picks a SQL template by type. It
 * fills the template's placeholders through FormatSQL, or through FormatSQL2, which also wraps the
 * query in USE statements when another catalog is named. Foreign keys, indexes, unique keys and
 * stored-procedure result columns need several queries or reshaping, so dedicated methods build an
 * in-memory DataTable and return it through a table reader. The restriction array passes through
 * all these calls, FormatSQL rewrites its schema slot in place, and the cached InitialCatalog is
 * the database each USE-wrapped batch returns to.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using System.Globalization;
using Microsoft.VisualStudio.Data;
using Microsoft.VisualStudio.Data.AdoDotNet;
using Sybase.Data.AseClient;

namespace Sybase.VSIntegration.ASE {
  /// <summary>
  /// An instance's only state is the cached default catalog; everything else arrives through the
  /// restriction arrays passed to each call.
  /// </summary>
  class AseDataObjectEnumerator : DataObjectEnumerator {
    /// <summary>
    /// Filled lazily by InitialCatalog. It stays null, and is looked up again on each read, while
    /// the connection reports no string DefaultCatalog.
    /// </summary>
    private string initialCatalog;

    /// <summary>
    /// Returns a reader over the objects of one type. Restrictions are positional: index 0 is the
    /// catalog, 1 the schema (a LIKE pattern in most templates), 2 an object name, and 3 a key name
    /// where a template uses {3}. A null typeName or an unknown type raises an exception before any
    /// SQL runs.
    /// </summary>
    public override DataReader EnumerateObjects(string typeName, object[] items, object[] restrictions, string sort, object[] parameters) {
      if (typeName == null) {
        throw new ArgumentNullException("typeName");
      }

      // The lock taken here is released only by the finally block at the end, so every branch,
      // including the early returns through the helper methods, has to stay inside the try.
      DbConnection conn = this.Connection.GetLockedProviderObject() as DbConnection;

      try {
        // Any state other than Open leads to Open, so the commands below always run on an opened
        // connection.
        if (this.Connection.State != DataConnectionState.Open) {
          this.Connection.Open();
        }

        // This command serves only the branches that set CommandText and fall through to
        // ExecuteReader at the end; branches that return early create their own commands.
        DbCommand cmd = conn.CreateCommand();

        if (typeName.Equals(DataObjectTypeName.Root, StringComparison.InvariantCultureIgnoreCase)) {
          // The root query ignores the caller's restrictions and uses a fresh one-element array
          // holding the initial catalog. With one element, FormatSQL skips its schema step and
          // fills only '{0}'. When no default catalog is known, String.Format prints the null as
          // empty text, so InitialCatalog comes back as ''.
          restrictions = new object[] { this.InitialCatalog };
          cmd.CommandText = this.FormatSQL(restrictions, rootEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.Catalog, StringComparison.InvariantCultureIgnoreCase)) {
          // Catalog and DataType templates have no placeholders, so restrictions have no effect on
          // them.
          cmd.CommandText = catalogEnumerationSql;
        } else if (typeName.Equals(DataObjectTypeName.Schema, StringComparison.InvariantCultureIgnoreCase)) {
          // Schemas go through FormatSQL rather than FormatSQL2, so no USE wrapper is added; the
          // template itself qualifies sysusers with the catalog given in {0}.
          cmd.CommandText = FormatSQL(restrictions, schemaEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.Default, StringComparison.InvariantCultureIgnoreCase)) {
          // Most of the remaining types use FormatSQL2, which can switch to the restricted catalog
          // for the query and switch back afterwards.
          cmd.CommandText = FormatSQL2(restrictions, defaultEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.ProxyTable, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, proxyTableEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.Rule, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, ruleEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.StoredProcedure, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, spEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.StoredProcedureParameter, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, spParaEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.StoredProcedureColumn, StringComparison.InvariantCultureIgnoreCase)) {
          // Retrieve the result set schema by using the ExecuteReader(CommandBehavior.SchemaOnly)
          // method, which is expensive, but not fail-safe.
          if (restrictions.Length < 3 || !(restrictions[0] is string) || !(restrictions[1] is string) || !(restrictions[2] is string)) {
            // Reached when fewer than three restrictions are given or any of the first three is
            // not a string, since catalog, owner and procedure name are all needed to build the
            // EXEC statement.
            throw new NotSupportedException();
          }

          // A separate command is created; this branch returns before cmd would ever run.
          DbCommand cmd2 = conn.CreateCommand();
          cmd2.CommandType = CommandType.Text;
          // Each name part is wrapped in brackets with every ']' doubled, so a procedure named
          // my]proc becomes [my]]proc] and stays a single identifier.
          cmd2.CommandText = String.Format(CultureInfo.CurrentCulture, "exec [{0}].[{1}].[{2}]", ((string)restrictions[0]).Replace("]", "]]"), ((string)restrictions[1]).Replace("]", "]]"), ((string)restrictions[2]).Replace("]", "]]"));

          DataTable schemaTable = null;
          DbDataReader reader = null;

          try {
            // SchemaOnly asks the provider for result metadata without rows. An AseException is
            // swallowed, which leaves schemaTable null and makes the result an empty table with
            // the columns below. Other exception types still propagate, after the finally block
            // closes the reader.
            reader = cmd2.ExecuteReader(CommandBehavior.SchemaOnly);
            schemaTable = reader.GetSchemaTable();
          } catch (AseException) {
            // ignore error
          } finally {
            if (reader != null) {
              reader.Close();
            }
          }

          // The result table's column order and types follow the StoredProcedureColumn names, and
          // each schema row is copied into them by position.
          DataTable dataTable = new DataTable();

          // Set the locale appropriately so that string comparisons involving data in this table use the correct culture-sensitive comparison routines.
          dataTable.Locale = CultureInfo.CurrentCulture;

          dataTable.Columns.Add(StoredProcedureColumn.Catalog, typeof(System.String));
          dataTable.Columns.Add(StoredProcedureColumn.Schema, typeof(System.String));
          dataTable.Columns.Add(StoredProcedureColumn.StoredProcedure, typeof(System.String));
          dataTable.Columns.Add(StoredProcedureColumn.Name, typeof(System.String));
          dataTable.Columns.Add(StoredProcedureColumn.Ordinal, typeof(System.Int32));
          dataTable.Columns.Add(StoredProcedureColumn.ProviderType, typeof(System.Int32));
          dataTable.Columns.Add(StoredProcedureColumn.FrameworkType, typeof(System.Type));
          dataTable.Columns.Add(StoredProcedureColumn.Length, typeof(System.Int32));
          dataTable.Columns.Add(StoredProcedureColumn.Precision, typeof(System.Int16));
          dataTable.Columns.Add(StoredProcedureColumn.Scale, typeof(System.Int16));
          dataTable.Columns.Add(StoredProcedureColumn.Nullable, typeof(System.Boolean));

          if (schemaTable != null) {
            foreach (DataRow row in schemaTable.Rows) {
              // Catalog, schema and procedure come from the restrictions; the rest come from the
              // standard GetSchemaTable columns describing the same result column.
              dataTable.Rows.Add(new object[]{restrictions[0],
                                              restrictions[1],
                                              restrictions[2],
                                              row["ColumnName"],
                                              row["ColumnOrdinal"],
                                              row["ProviderType"],
                                              row["DataType"],
                                              row["ColumnSize"],
                                              row["NumericPrecision"],
                                              row["NumericScale"],
                                              row["AllowDBNull"]});
            }
          }

          // Returning inside the try still runs the finally block, so the connection lock is
          // released on this path too.
          return new AdoDotNetDataTableReader(dataTable);
        } else if (typeName.Equals(DataObjectTypeName.Table, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, tableEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.Column, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, columnEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.CheckConstraint, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, ccEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.ForeignKey, StringComparison.InvariantCultureIgnoreCase)) {
          // Types whose rows need extra per-row queries or reshaping are delegated. Each helper
          // runs its own commands on the same locked connection and returns a table-backed reader.
          return this.EnumerateForeignKey(conn, items, restrictions, sort, parameters);
        } else if (typeName.Equals(DataObjectTypeName.Index, StringComparison.InvariantCultureIgnoreCase)) {
          // Index, PrimaryKey and UniqueConstraint share one helper and differ only in the
          // template passed, which decides which sysindexes rows qualify.
          return this.EnumerateIndexObject(conn, items, restrictions, sort, parameters, indexEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.PrimaryKey, StringComparison.InvariantCultureIgnoreCase)) {
          return this.EnumerateIndexObject(conn, items, restrictions, sort, parameters, pkEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.Trigger, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, triggerEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.UniqueConstraint, StringComparison.InvariantCultureIgnoreCase)) {
          return this.EnumerateIndexObject(conn, items, restrictions, sort, parameters, ucEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.UserDefinedFunction, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, udfEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.UserDefinedFunctionParameter, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, udfParaEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.UserDefinedType, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, udtEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.View, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, viewEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.ViewColumn, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, vcEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.InsteadOfTrigger, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, iotEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.WebServicesAsTable, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = FormatSQL2(restrictions, wsAsTableEnumerationSql);
        } else if (typeName.Equals(DataObjectTypeName.DataType, StringComparison.InvariantCultureIgnoreCase)) {
          cmd.CommandText = dataTypeEnumerationSql;
        } else if (typeName.Equals(DataObjectTypeName.TableUniqueKey, StringComparison.InvariantCultureIgnoreCase)) {
          // TableUniqueKey, TableUniqueKeyColumn, TableForeignKey and TableForeignKeyColumn have
          // dedicated helpers because booleans, ordinals or split column pairs are derived in C#.
          return this.EnumerateTableUniqueKey(conn, items, restrictions, sort, parameters);
        } else if (typeName.Equals(DataObjectTypeName.TableUniqueKeyColumn, StringComparison.InvariantCultureIgnoreCase)) {
          return this.EnumerateTableUniqueKeyColumn(conn, items, restrictions, sort, parameters);
        } else if (typeName.Equals(DataObjectTypeName.TableForeignKey, StringComparison.InvariantCultureIgnoreCase)) {
          return this.EnumerateTableForeignKey(conn, items, restrictions, sort, parameters);
        } else if (typeName.Equals(DataObjectTypeName.TableForeignKeyColumn, StringComparison.InvariantCultureIgnoreCase)) {
          return this.EnumerateTableForeignKeyColumn(conn, items, restrictions, sort, parameters);
        } else {
          // Type names that match none of the branches above, compared case-insensitively with the
          // invariant culture, are refused.
          throw new NotSupportedException();
        }

        // Only branches that set cmd.CommandText reach this point. The data reader is handed back
        // still open, while the finally block below releases the lock.
        return new AdoDotNetDataReader(cmd.ExecuteReader());
      } finally {
        this.Connection.UnlockProviderObject();
      }
    }

    /// <summary>
    /// Fills a template's {n} placeholders from the restriction array. A null or empty array
    /// returns the template untouched, placeholders included. The schema slot is rewritten in the
    /// caller's own array, so FormatSQL2, the foreign-key helpers and rows that echo the schema all
    /// see the replacement afterwards.
    /// </summary>
    private string FormatSQL(object[] restrictions, string rawSql) {
      if (restrictions == null || restrictions.Length == 0) {
        return rawSql;
      }

      // Process restrictions: if not specified, make it AnyString (%)
      // When restrictions are specified, there are two scenarios:
      // 1. restrictions are given as single '{}'; restrictions mean to be not specified
      // 2. restrictions are given as single '{} or multiple strings; restrictions mean to be specified
      if (restrictions.Length > 1) {
        // Example: {"pubs2", " {any} ", "titles"} trims to "{any}", which is wrapped in braces, so
        // slot 1 becomes "%" and a like '{1}' clause matches every owner. A null schema is
        // replaced the same way. An empty string is kept as it is. A non-null schema that is not a
        // string fails the cast.
        string res2 = (restrictions[1] == null) ? null : ((string)restrictions[1]).Trim();
        if (res2 == null || (res2.StartsWith("{") && res2.EndsWith("}"))) {
          restrictions[1] = "%";
        }
      }

      // Double single quotes so that restriction values stay inside their string literals
      object[] args = new object[restrictions.Length];
      // Only string arguments have their quotes doubled; other values reach String.Format
      // unchanged. Example: O'Brien becomes O''Brien inside '{1}'. A template that refers to a
      // slot beyond the array length makes String.Format throw FormatException.
      for (int i = 0; i < restrictions.Length; i++) {
        string value = restrictions[i] as string;
        args[i] = (value == null) ? restrictions[i] : value.Replace("'", "''");
      }

      // CurrentCulture affects only how non-string arguments, such as numbers, are rendered.
      return String.Format(CultureInfo.CurrentCulture, rawSql, args);
    }

    /// <summary>
    /// Formats the template and, when the restrictions name a catalog other than the initial one,
    /// wraps the result so it runs in that catalog. The array must be non-null with at least one
    /// element, because element 0 is read after formatting. It also needs a second element unless
    /// the first two checks already return.
    /// </summary>
    private string FormatSQL2(object[] restrictions, string rawSql) {
      string sql = FormatSQL(restrictions, rawSql);
      // if restrictions[Catalog] is not specified or initial catalog
      if (this.InitialCatalog.Equals(restrictions[0]) || String.IsNullOrEmpty(restrictions[0] as string) || String.IsNullOrEmpty(restrictions[1] as string)) {
        return sql;
      }

      // "USE Catalog \n <Sql> \n USE initCatalog"
      return String.Format(CultureInfo.CurrentCulture, "USE {0} \n" + sql + " \nUSE {1}", restrictions[0] as string, this.InitialCatalog);
    }

    /// <summary>
    /// Builds a one-row query for the named constraint that returns 16 columns, col1 to col16. Each
    /// column holds the text 'foreign column=referenced column' for one key position, built with
    /// col_name on the foreign and primary database ids.
    /// </summary>
    private string BuildForeignKeyColumnSQL(string fkName, string schemaName) {
      string sql = "SELECT \n";
      string subsql = "   col{0}  = col_name(tableid, fokey{0},  frgndbid) + '=' + col_name(reftabid, refkey{0},  pmrydbid)";
      string subsql2 = "FROM {0}.dbo.sysreferences r, {0}.dbo.sysobjects o, {0}.dbo.sysusers u ";
      string subsql3 = "WHERE r.constrid = o.id and o.name = '{0}' and o.type = 'RI' and o.uid = u.uid and u.name = '{1}'";

      // The constraint and owner names are written into the template here, before FormatSQL sees
      // it. FormatSQL doubles quotes only in its own arguments, so the doubling has to happen at
      // this point.
      if (fkName != null) {
        fkName = fkName.Replace("'", "''");
      }
      if (schemaName != null) {
        schemaName = schemaName.Replace("'", "''");
      }

      // i runs from 1 to 16, and every column except the 16th gets a trailing comma, so no comma
      // sits before FROM.
      for (int i = 1; i < 17; i++) {
        string subsql4 = String.Format(CultureInfo.CurrentCulture, subsql, i);

        if (i != 16) {
          subsql4 += ",";
        }

        subsql4 += " \n";
        sql += subsql4;
      }

      // subsql2 is appended unformatted so that its {0} survives for the caller's FormatSQL2,
      // which fills it with the catalog; only the WHERE clause is formatted here.
      return sql + subsql2 + String.Format(CultureInfo.CurrentCulture, subsql3, fkName, schemaName);
    }

    /// <summary>
    /// Lists the foreign keys of one table with their referenced table and a comma-separated list
    /// of referenced columns. The outer query is read by fkEnumerationSql's column positions 0–6,
    /// and for each key a second query runs while the outer reader is still open.
    /// </summary>
    private DataReader EnumerateForeignKey(DbConnection conn, object[] items, object[] restrictions, string sort, object[] parameters) {
      DataTable dataTable = new DataTable();
      dataTable.Columns.Add(ForeignKey.Catalog, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.Schema, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.Table, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.Name, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.ReferencedTableCatalog, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.ReferencedTableSchema, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.ReferencedTableName, typeof(System.String));
      dataTable.Columns.Add(ForeignKey.ReferencedTableColumns, typeof(System.String));

      DbCommand cmd = conn.CreateCommand();
      // This FormatSQL2 call may already turn a null schema into "%" in restrictions, and the
      // per-key query below reuses that same array.
      cmd.CommandText = FormatSQL2(restrictions, fkEnumerationSql);

      DbDataReader reader = cmd.ExecuteReader(CommandBehavior.Default);
      if (reader.HasRows) {
        while (reader.Read()) {
          DataRow row = dataTable.NewRow();
          row[ForeignKey.Catalog] = reader.GetValue(0);
          row[ForeignKey.Schema] = reader.GetValue(1);
          row[ForeignKey.Table] = reader.GetValue(2);
          row[ForeignKey.Name] = reader.GetValue(3);
          row[ForeignKey.ReferencedTableCatalog] = reader.GetValue(4);
          row[ForeignKey.ReferencedTableSchema] = reader.GetValue(5);
          row[ForeignKey.ReferencedTableName] = reader.GetValue(6);

          DbCommand cmd2 = conn.CreateCommand();
          // The owner for the column query is restrictions[1]. The built SQL again goes through
          // FormatSQL2, which fills the leftover {0} and adds any USE wrapper.
          cmd2.CommandText = FormatSQL2(restrictions, this.BuildForeignKeyColumnSQL(row[ForeignKey.Name] as string, restrictions[1] as string));

          DbDataReader reader2 = cmd2.ExecuteReader(CommandBehavior.Default);
          ArrayList al = new ArrayList();

          if (reader2.HasRows) {
            while (reader2.Read()) {

              int col;
              // Scans the 16 slots in order and stops at the first whose text before '=' is empty,
              // treating it as the end of the key. Only the referenced part after '=' is kept.
              // Example: 'au_id=au_id', 'ord=line', '=' yields au_id and line.
              for (col = 0; col < 16; col++) {
                string[] value = (reader2.GetValue(col) as string).Split(new char[] { '=' });
                if (value[0].Equals("")) {
                  break;
                }
                al.Add(value[1]);
              }
            }
          }

          reader2.Close();

          // Joins the collected names with ", ": two names give "au_id, line", and no names give
          // an empty string.
          string str = "";
          object[] values = al.ToArray();
          for (int n = 0; n < values.Length; n++) {
            str += values[n];
            if (n < values.Length - 1) {
              str += ", ";
            }
          }
          row[ForeignKey.ReferencedTableColumns] = str;

          dataTable.Rows.Add(row);
        }
      }
      reader.Close();

      return new AdoDotNetDataTableReader(dataTable);
    }

    /// <summary>
    /// Shared by Index, PrimaryKey and UniqueConstraint. The given template picks the index rows,
    /// and its columns 0–3 must be catalog, schema, table and name. For each index, two more kinds
    /// of query then fetch its key count and the name of each key column.
    /// </summary>
    private DataReader EnumerateIndexObject(DbConnection conn, object[] items, object[] restrictions, string sort, object[] parameters, string sql) {
      DataTable dataTable = new DataTable();
      dataTable.Columns.Add(Index.Catalog, typeof(System.String));
      dataTable.Columns.Add(Index.Schema, typeof(System.String));
      dataTable.Columns.Add(Index.Table, typeof(System.String));
      dataTable.Columns.Add(Index.Name, typeof(System.String));
      dataTable.Columns.Add(Index.ReferredColumns, typeof(System.String));

      DbCommand cmd = conn.CreateCommand();
      cmd.CommandText = FormatSQL2(restrictions, sql);

      DbDataReader reader = cmd.ExecuteReader(CommandBehavior.Default);
      if (reader.HasRows) {
        while (reader.Read()) {

          DataRow row = dataTable.NewRow();
          row[Index.Catalog] = reader.GetValue(0);
          row[Index.Schema] = reader.GetValue(1);
          row[Index.Table] = reader.GetValue(2);
          row[Index.Name] = reader.GetValue(3);

          // cmd is replaced by a new command for the per-index queries while the outer reader
          // stays open. The index name from the current row is built into the template text
          // itself, while {0}–{2} still come from the restrictions.
          cmd = conn.CreateCommand();
          cmd.CommandText = FormatSQL2(restrictions, "SELECT keycnt FROM {0}.dbo.sysindexes WHERE id = object_id('{1}.{2}') AND name = '" + row[Index.Name] + "'");
          // The unboxing cast requires keycnt to arrive as a boxed Int16; a null or another
          // numeric type makes it throw.
          short keyCount = (short)cmd.ExecuteScalar();
          ArrayList al = new ArrayList();

          // index_col is queried for positions 1 to keyCount, and null or empty answers are
          // skipped. Example: keycnt 2 returning au_lname and au_fname gives "au_lname, au_fname".
          for (int i = 1; i <= keyCount; i++) {
            cmd.CommandText = FormatSQL2(restrictions, "SELECT index_col('{1}.{2}', i.indid, " + i + ") FROM {0}.dbo.sysindexes i WHERE id = object_id('{1}.{2}') AND name = '" + row[Index.Name] + "'");

            object obj = cmd.ExecuteScalar();
            if (!String.IsNullOrEmpty(obj as string)) {
              al.Add(obj);
            }
          }

          string str = "";
          object[] values = al.ToArray();
          for (int n = 0; n < values.Length; n++) {
            str += values[n];
            if (n < values.Length - 1) {
              str += ", ";
            }
          }
          row[Index.ReferredColumns] = str;

          dataTable.Rows.Add(row);
        }
      }
      reader.Close();

      return new AdoDotNetDataTableReader(dataTable);
    }

    /// <summary>
    /// Lists the unique keys of one table from ukEnumerationSql and turns its YES/NO fifth column
    /// into a boolean.
    /// </summary>
    private DataReader EnumerateTableUniqueKey(DbConnection conn, object[] items, object[] restrictions, string sort, object[] parameters) {
      DataTable dataTable = new DataTable();
      dataTable.Columns.Add(TableUniqueKey.Catalog, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKey.Schema, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKey.Table, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKey.Name, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKey.IsPrimary, typeof(System.Boolean));

      DbCommand cmd = conn.CreateCommand();
      cmd.CommandText = FormatSQL2(restrictions, ukEnumerationSql);

      DbDataReader reader = cmd.ExecuteReader(CommandBehavior.Default);
      if (reader.HasRows) {
        while (reader.Read()) {

          DataRow row = dataTable.NewRow();
          row[TableUniqueKey.Catalog] = reader.GetValue(0);
          row[TableUniqueKey.Schema] = reader.GetValue(1);
          row[TableUniqueKey.Table] = reader.GetValue(2);
          row[TableUniqueKey.Name] = reader.GetValue(3);
          // Only the exact string YES gives true. NO, any other text or DBNull give false, because
          // Equals against "YES" fails for them.
          row[TableUniqueKey.IsPrimary] = (reader.GetValue(4).Equals("YES")) ? true : false;

          dataTable.Rows.Add(row);
        }
      }
      reader.Close();

      return new AdoDotNetDataTableReader(dataTable);
    }

    /// <summary>
    /// Lists the columns of one unique key in order. Four restrictions are required (catalog,
    /// schema, table and key name), because both queries use {3} and the rows copy restrictions[0]
    /// to [3].
    /// </summary>
    private DataReader EnumerateTableUniqueKeyColumn(DbConnection conn, object[] items, object[] restrictions, string sort, object[] parameters) {
      DataTable dataTable = new DataTable();
      dataTable.Columns.Add(TableUniqueKeyColumn.Catalog, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKeyColumn.Schema, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKeyColumn.Table, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKeyColumn.TableUniqueKey, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKeyColumn.Name, typeof(System.String));
      dataTable.Columns.Add(TableUniqueKeyColumn.Ordinal, typeof(System.Int32));

      DbCommand cmd = conn.CreateCommand();
      // first get the key number
      cmd.CommandText = FormatSQL2(restrictions, "SELECT keycnt FROM {0}.dbo.sysindexes WHERE id = object_id('{1}.{2}') AND name = '{3}'");
      // Uses the same Int16 unboxing as EnumerateIndexObject; the key count bounds the index_col
      // loop below.
      short keyCount = (short)cmd.ExecuteScalar();

      // then get the column list
      ArrayList al = new ArrayList();

      for (int i = 1; i <= keyCount; i++) {
        cmd.CommandText = FormatSQL2(restrictions, "SELECT index_col('{1}.{2}', i.indid, " + i + ") FROM {0}.dbo.sysindexes i WHERE id = object_id('{1}.{2}') AND name = '{3}'");
        object obj = cmd.ExecuteScalar();
        if (!String.IsNullOrEmpty(obj as string)) {
          al.Add(obj);
        }
      }

      // Ordinal is Rows.Count + 1 at insertion, so rows are numbered 1, 2, 3 in index_col order,
      // and skipped empty positions leave no gaps. Catalog, schema, table and key are echoed from
      // the restrictions as they stand after FormatSQL2, so a schema given as null appears as %.
      foreach (object name in al) {
        DataRow row = dataTable.NewRow();
        row[TableUniqueKeyColumn.Catalog] = restrictions[0];
        row[TableUniqueKeyColumn.Schema] = restrictions[1];
        row[TableUniqueKeyColumn.Table] = restrictions[2];
        row[TableUniqueKeyColumn.TableUniqueKey] = restrictions[3];
        row[TableUniqueKeyColumn.Name] = name as string;
        row[TableUniqueKeyColumn.Ordinal] = dataTable.Rows.Count + 1;
        dataTable.Rows.Add(row);
      }

      return new AdoDotNetDataTableReader(dataTable);
    }

    /// <summary>
    /// Runs the same query, with the same column positions, as EnumerateForeignKey, but without a
    /// per-key column lookup. Position 4, the referenced catalog, is skipped, and only the
    /// referenced schema and table are kept.
    /// </summary>
    private DataReader EnumerateTableForeignKey(DbConnection conn, object[] items, object[] restrictions, string sort, object[] parameters) {
      DataTable dataTable = new DataTable();
      dataTable.Columns.Add(TableForeignKey.Catalog, typeof(System.String));
      dataTable.Columns.Add(TableForeignKey.Schema, typeof(System.String));
      dataTable.Columns.Add(TableForeignKey.Table, typeof(System.String));
      dataTable.Columns.Add(TableForeignKey.Name, typeof(System.String));
      dataTable.Columns.Add(TableForeignKey.ReferencedTableSchema, typeof(System.String));
      dataTable.Columns.Add(TableForeignKey.ReferencedTable, typeof(System.String));

      DbCommand cmd = conn.CreateCommand();
      cmd.CommandText = FormatSQL2(restrictions, fkEnumerationSql);

      DbDataReader reader = cmd.ExecuteReader(CommandBehavior.Default);
      if (reader.HasRows) {
        while (reader.Read()) {
          DataRow row = dataTable.NewRow();

          row[TableForeignKey.Catalog] = reader.GetValue(0);
          row[TableForeignKey.Schema] = reader.GetValue(1);
          row[TableForeignKey.Table] = reader.GetValue(2);
          row[TableForeignKey.Name] = reader.GetValue(3);

          row[TableForeignKey.ReferencedTableSchema] = reader.GetValue(5);
          row[TableForeignKey.ReferencedTable] = reader.GetValue(6);

          dataTable.Rows.Add(row);
        }
      }
      reader.Close();

      return new AdoDotNetDataTableReader(dataTable);
    }

    /// <summary>
    /// Lists the column pairs of every foreign key on one table whose frgndbname and pmrydbname are
    /// both null. Each pair becomes one row with the local column, the referenced column and its
    /// 1-based position.
    /// </summary>
    private DataReader EnumerateTableForeignKeyColumn(DbConnection conn, object[] items, object[] restrictions, string sort, object[] parameters) {
      DataTable dataTable = new DataTable();
      dataTable.Columns.Add(TableForeignKeyColumn.Catalog, typeof(System.String));
      dataTable.Columns.Add(TableForeignKeyColumn.Schema, typeof(System.String));
      dataTable.Columns.Add(TableForeignKeyColumn.Table, typeof(System.String));
      dataTable.Columns.Add(TableForeignKeyColumn.TableForeignKey, typeof(System.String));
      dataTable.Columns.Add(TableForeignKeyColumn.Name, typeof(System.String));
      dataTable.Columns.Add(TableForeignKeyColumn.ReferencedColumn, typeof(System.String));
      dataTable.Columns.Add(TableForeignKeyColumn.Ordinal, typeof(System.Int32));

      DbCommand cmd = conn.CreateCommand();
      cmd.CommandText = FormatSQL2(restrictions, "SELECT object_name(constrid,frgndbid) FROM {0}.dbo.sysreferences WHERE tableid = object_id('{1}.{2}') AND frgndbname = null AND pmrydbname = null");

      // All constraint names are read first. The outer reader stays open during the per-key
      // queries and is closed only at the end.
      DbDataReader reader1 = cmd.ExecuteReader(CommandBehavior.Default);
      ArrayList al1 = new ArrayList();
      if (reader1.HasRows) {
        while (reader1.Read()) {
          al1.Add(reader1.GetValue(0));
        }
      }

      if (al1.Count > 0) {
        foreach (object val in al1) {
          cmd = conn.CreateCommand();
          // Each key gets its own command, built by BuildForeignKeyColumnSQL with the owner from
          // restrictions[1] and wrapped by FormatSQL2.
          cmd.CommandText = FormatSQL2(restrictions, this.BuildForeignKeyColumnSQL(val as string, restrictions[1] as string));

          DbDataReader reader2 = cmd.ExecuteReader(CommandBehavior.Default);
          if (reader2.HasRows) {
            while (reader2.Read()) {
              // Unlike EnumerateForeignKey, both halves of each 'local=referenced' pair are kept
              // and each pair becomes its own row. Ordinal is the slot number col + 1, and the
              // loop stops at the first slot with nothing before '='. Example: 'a=x', 'b=y', '='
              // gives rows with ordinals 1 and 2.
              for (int col = 0; col < 16; col++) {
                string[] value = (reader2.GetValue(col) as string).Split(new char[] { '=' });
                if (value[0].Equals("")) {
                  break;
                }

                DataRow row = dataTable.NewRow();
                row[TableForeignKeyColumn.Catalog] = restrictions[0];
                row[TableForeignKeyColumn.Schema] = restrictions[1];
                row[TableForeignKeyColumn.Table] = restrictions[2];
                row[TableForeignKeyColumn.TableForeignKey] = val as string;
                row[TableForeignKeyColumn.Name] = value[0];
                row[TableForeignKeyColumn.ReferencedColumn] = value[1];
                row[TableForeignKeyColumn.Ordinal] = col + 1;
                dataTable.Rows.Add(row);
              }
            }
          }
          reader2.Close();
        }
      }
      reader1.Close();

      return new AdoDotNetDataTableReader(dataTable);
    }

    /// <summary>
    /// Reads DefaultCatalog from the connection's SourceInformation on first use and caches it. The
    /// root query reports this value, and FormatSQL2 returns to it with USE. FormatSQL2 calls
    /// Equals on it, so it needs to be non-null there.
    /// </summary>
    private string InitialCatalog {
      get {
        if (this.initialCatalog == null) {
          this.initialCatalog = this.Connection.SourceInformation["DefaultCatalog"] as string;
        }

        return initialCatalog;
      }
    }

    // Enumeration SQL sampleS
    private const string rootEnumerationSql = "SELECT"
                                            + "   [Server] = @@servername, "
                                            + "   [InitialCatalog] = '{0}', "
                                            + "   [Schema] = user";

    /// <summary>
    /// Lists databases from master.dbo.sysdatabases, filtered by one status bit and sorted by name.
    /// It has no placeholders, so the result is the same for any restrictions.
    /// </summary>
    private const string catalogEnumerationSql = "SELECT"
                                               + "   [Name] = name, "
                                               + "   [CreateDate] = crdate, "
                                               + "   [DumpDate] = dumptrdate "
                                               + "FROM"
                                               + "   master.dbo.sysdatabases "
                                               + "WHERE"
                                               + "   (status & 32) != 32 "
                                               + "ORDER BY 1";

    /// <summary>
    /// {0} is both the echoed catalog and the database whose sysusers is read. Only rows whose uid
    /// differs from gid are kept.
    /// </summary>
    private const string schemaEnumerationSql = "SELECT"
                                              + "   [Catalog] = '{0}', "
                                              + "   [Name] = u.name "
                                              + "FROM"
                                              + "   {0}.dbo.sysusers u "
                                              + "WHERE u.uid != u.gid";

    /// <summary>
    /// The FormatSQL2 templates share one placeholder scheme: {0} is the catalog, both echoed and
    /// used to qualify system tables; {1} is the owner, usually as a LIKE pattern; {2} is an object
    /// name. Defaults here and rules in ruleEnumerationSql join sysobjects to sysprocedures with
    /// the same filters and differ only in object type D versus R.
    /// </summary>
    private const string defaultEnumerationSql = "SELECT"
                                               + "   [Catalog] = '{0}', "
                                               + "   [Schema] = u.name, "
                                               + "   [Name] = o.name "
                                               + "FROM"
                                               + "   {0}.dbo.sysobjects o, {0}.dbo.sysusers u, {0}.dbo.sysprocedures p "
                                               + "WHERE"
                                               + "   o.uid = u.uid AND u.name like '{1}' "
                                               + "AND o.id = p.id AND p.sequence = 0 AND p.status & 4096 != 4096 AND o.type = 'D'";

    /// <summary>
    /// Selects objects of type U, S or V that have a given sysstat2 bit set. It drops any object
    /// whose name appears in the same sysattributes join that wsAsTableEnumerationSql lists, so
    /// those objects are reported only there.
    /// </summary>
    private const string proxyTableEnumerationSql = "SELECT"
                                              + "   [Catalog] = '{0}', "
                                              + "   [Schema] = u.name, "
                                              + "   [Name] = o.name, "
                                              + "   [Type] = o.type "
                                              + "FROM"
                                              + "   {0}.dbo.sysobjects o, {0}.dbo.sysusers u "
                                              + "WHERE"
                                              + "   o.uid = u.uid AND u.name like '{1}' AND (o.type = 'U' OR o.type = 'S' OR o.type = 'V') "
                                              + "AND ((o.sysstat2&1024)=1024) "
                                              + "AND o.name NOT IN "
                                              + "(SELECT substring (object_name(sa1.object),1,30) FROM {0}.dbo.sysattributes sa1, {0}.dbo.sysattributes sa2 WHERE sa1.class=18 AND sa1.char_value!= null AND sa1.object_cinfo = sa2.object_cinfo AND sa1.object_type='P' AND sa2.object_type='WF')";

    /// <summary>
    /// Same as defaultEnumerationSql except that the object type is R.
    /// </summary>
    private const string ruleEnumerationSql = "SELECT"
                                                + "   [Catalog] = '{0}', "
                                                + "   [Schema] = u.name, "
                                                + "   [Name] = o.name "
                                                + "FROM"
                                                + "   {0}.dbo.sysobjects o, {0}.dbo.sysusers u, {0}.dbo.sysprocedures p "
                                                + "WHERE"
                                                + "   o.uid = u.uid AND u.name like '{1}' "
                                                + "AND o.id = p.id AND p.sequence = 0 AND p.status & 4096 != 4096 AND o.type = 'R'";
    
    /// <summary>
    /// Stored procedures are objects of type P whose owner matches the {1} pattern.
    /// </summary>
    private const string spEnumerationSql = "SELECT"
                                          + "   [Catalog] = '{0}', "
                                          + "   [Schema] = u.name, "
                                          + "   [Name] = o.name "
                                          + "FROM"
                                          + "   {0}.dbo.sysusers u, {0}.dbo.sysobjects o "
                                          + "WHERE"
                                          + "   u.uid=o.uid AND u.name like '{1}' AND o.type='P'";

    /// <summary>
    /// Parameters are the syscolumns rows of the object resolved by object_id('{1}.{2}'), and the
    /// StoredProcedure column echoes {2}. Precision and scale go through CASE expressions that give
    /// 0 in their NULL branch, and IsOutput returns status2 unchanged.
    /// </summary>
    private const string spParaEnumerationSql = "SELECT"
                                              + "   [Catalog] = '{0}', "
                                              + "   [Schema] = u.name, "
                                              + "   [StoredProcedure] = '{2}', "
                                              + "   [Name] = c.name, "
                                              + "   [Ordinal] = c.colid, "
                                              + "   [SystemType] = t.name, "
                                              + "   [Length] = c.length, "
                                              + "   [Precision] = (CASE WHEN c.prec = NULL THEN 0 ELSE c.prec END), "
                                              + "   [Scale] = (CASE WHEN c.scale = NULL THEN 0 ELSE c.scale END), "
                                              + "   [IsOutput] = c.status2 "
                                              + "FROM"
                                              + "   {0}.dbo.sysusers u, {0}.dbo.sysobjects o, {0}.dbo.syscolumns c JOIN {0}.dbo.systypes t "
                                              + "ON c.usertype = t.usertype "
                                              + "WHERE"
                                              + "   c.id = object_id('{1}.{2}') AND c.id = o.id AND o.uid = u.uid";

    /// <summary>
    /// Type is 1 for objects of type U and 2 for type S. Objects with the sysstat2 bit that
    /// proxyTableEnumerationSql requires are excluded, so each such object lands in one of the two
    /// lists.
    /// </summary>
    private const string tableEnumerationSql = "SELECT"
                                             + "   [Catalog] = '{0}', "
                                             + "   [Schema] = u.name, "
                                             + "   [Name] = o.name, "
                                             + "   [Type] = (CASE WHEN o.type = 'U' THEN 1 ELSE 2 END) "
                                             + "FROM"
                                             + "   {0}.dbo.sysobjects o, {0}.dbo.sysusers u "
                                             + "WHERE"
                                             + "   o.uid = u.uid AND u.name like '{1}' AND (o.type = 'U' OR o.type = 'S') "
                                             + "AND ((o.sysstat2&1024)<>1024)";

    /// <summary>
    /// The *= outer joins to syscomments, sysprocedures, systypes and sysxtypes keep a column's row
    /// even when it has no matching default or type row. SystemType prefers the sysxtypes name,
    /// then get_xtypename, then the systypes name. Nullable is YES or NO from one status bit, and
    /// Default is the syscomments text.
    /// </summary>
    private const string columnEnumerationSql = "SELECT"
                                              + "   [Catalog] = '{0}', "
                                              + "   [Schema] = u.name, "
                                              + "   [Table] = o.name, "
                                              + "   [Name] = c.name, "
                                              + "   [Ordinal] = c.colid, "
                                              + "   [SystemType] = isnull(x.xtname, isnull(get_xtypename(c.xtype,c.xdbid), t.name)), "
                                              + "   [Length] = c.length, "
                                              + "   [Precision] = (CASE WHEN c.prec = NULL THEN 0 ELSE c.prec END), "
                                              + "   [Scale] = (CASE WHEN c.scale = NULL THEN 0 ELSE c.scale END), "
                                              + "   [Nullable] = (CASE WHEN c.status&8=8 THEN 'YES' ELSE 'NO' END), "
                                              + "   [Default] = c1.text "
                                              + "FROM"
                                              + "   {0}.dbo.syscolumns c, {0}.dbo.sysobjects o, {0}.dbo.sysusers u, {0}.dbo.syscomments c1, {0}.dbo.sysprocedures p, {0}.dbo.systypes t, {0}.dbo.sysxtypes x "
                                              + "WHERE"
                                              + "   o.uid = u.uid AND u.name like '{1}' AND o.name = '{2}' "
                                              + "AND c.id = o.id AND c.cdefault *= c1.id AND c.cdefault *= p.id AND p.sequence = 0 AND c.usertype *= t.usertype AND c.xtype *= x.xtid";

    /// <summary>
    /// Two parts are joined by UNION. Type 1 rows are constraints linked to a column through
    /// syscolumns.domain and name that column. Type 2 rows are constraints on the table that no
    /// column's domain refers to, with Column 'N/A'. Both parts keep only objects owned by dbo and
    /// echo {0}–{2} rather than reading them from the catalog.
    /// </summary>
    private const string ccEnumerationSql = "SELECT "
                                            + "   [Catalog] = '{0}', "
                                            + "   [Schema] = '{1}', "
                                            + "   [Table] = '{2}', "
                                            + "   [Name] = x.conname, "
                                            + "   [Type] = 1, "
                                            + "   [Column] = colname "
                                            + "FROM ( "
                                            + "   SELECT "
                                            + "       c.name colname, o.name conname, o.id "
                                            + "   FROM "
                                            + "       {0}.dbo.syscolumns c, {0}.dbo.sysobjects o "
                                            + "   WHERE o.id = c.domain AND c.id = object_id('{1}.{2}') "
                                            + ") x JOIN ( "
                                            + "   SELECT "
                                            + "       u.name, o.name conname, o.id "
                                            + "   FROM "
                                            + "       {0}.dbo.sysconstraints a, {0}.dbo.sysobjects o, {0}.dbo.sysusers u "
                                            + "   WHERE "
                                            + "       u.uid=o.uid AND u.name = 'dbo' AND a.tableid = object_id('{1}.{2}') "
                                            + "AND a.status & 128 = 128 AND a.constrid IN (SELECT [domain] FROM {0}.dbo.syscolumns WHERE id = object_id('{1}.{2}')) AND o.id = a.constrid "
                                            + ") y ON x.id = y.id "
                                            + "UNION "
                                            + "SELECT "
                                            + "   [Catalog] = '{0}', "
                                            + "   [Schema] = '{1}', "
                                            + "   [Table] = '{2}', "
                                            + "   [Name] = o.name, "
                                            + "   [Type] = 2, "
                                            + "   [Column] = 'N/A' "
                                            + "FROM "
                                            + "   {0}.dbo.sysconstraints a, {0}.dbo.sysobjects o, {0}.dbo.sysusers u "
                                            + "WHERE "
                                            + "   a.tableid = object_id('{1}.{2}') AND u.uid=o.uid AND u.name = 'dbo' AND a.status & 128 = 128 AND a.constrid NOT IN (SELECT [domain] FROM {0}.dbo.syscolumns WHERE id = object_id('{1}.{2}')) AND o.id = a.constrid";

    /// <summary>
    /// Column positions 0–6 are read by index in EnumerateForeignKey and EnumerateTableForeignKey,
    /// so reordering or inserting columns here shifts their values. Only references with both
    /// frgndbname and pmrydbname null are listed, and the owner must match the {1} pattern.
    /// </summary>
    private const string fkEnumerationSql = "SELECT"
                                          + "   [Catalog] = '{0}', "
                                          + "   [Schema] = u.name, "
                                          + "   [Table] = '{2}', "
                                          + "   [Name] = object_name(r.constrid, r.frgndbid), "
                                          + "   [ReferencedTableCatalog] = (CASE WHEN r.pmrydbname = null THEN '{0}' ELSE r.pmrydbname END), "
                                          + "   [ReferencedTableSchema] = u1.name, "
                                          + "   [ReferencedTableName] = o1.name "
                                          + "FROM"
                                          + "   {0}.dbo.sysusers u, {0}.dbo.sysusers u1, {0}.dbo.sysreferences r, {0}.dbo.sysobjects o,  {0}.dbo.sysobjects o1 "
                                          + "WHERE"
                                          + "   r.tableid = object_id('{1}.{2}') AND o1.id = r.reftabid "
                                          + "AND r.tableid = o.id AND o.uid = u.uid AND u.name like '{1}' "
                                          + "AND o1.uid = u1.uid AND r.frgndbname = null AND r.pmrydbname = null";

    /// <summary>
    /// Columns 0–3 feed EnumerateIndexObject. Rows are the indexes of the table resolved from
    /// {1}.{2}, limited to indid 1–254 and to the status combinations in the WHERE clause.
    /// </summary>
    private const string indexEnumerationSql = "SELECT"
                                             + "   [Catalog] = '{0}', "
                                             + "   [Schema] = u.name, "
                                             + "   [Table] = '{2}', "
                                             + "   [Name] = i.name "
                                             + "FROM"
                                             + "   {0}.dbo.sysusers u, {0}.dbo.sysindexes i, {0}.dbo.sysobjects o "
                                             + "WHERE"
                                             + "   i.id = object_id('{1}.{2}') "
                                             + "AND i.id = o.id AND o.uid = u.uid AND i.indid BETWEEN 1 AND 254 AND ((i.status & 16 = 16 OR i.status2 & 512 = 512) OR (i.status & 16 = 0 AND i.status2 & 512 = 0)) AND i.status2 & 2 <> 2";

    /// <summary>
    /// pkEnumerationSql and ucEnumerationSql differ only in whether status bit 2048 is set or
    /// clear. Together they split the rows of ukEnumerationSql, which reports that same bit as
    /// IsPrimary.
    /// </summary>
    private const string pkEnumerationSql = "SELECT"
                                          + "   [Catalog] = '{0}', "
                                          + "   [Schema] = u.name, "
                                          + "   [Table] = '{2}', "
                                          + "   [Name] = i.name "
                                          + "FROM"
                                          + "   {0}.dbo.sysusers u, {0}.dbo.sysindexes i, {0}.dbo.syssegments s, {0}.dbo.sysobjects o "
                                          + "WHERE"
                                          + "   i.id = object_id('{1}.{2}') "
                                          + "AND i.id = o.id AND o.uid = u.uid AND i.segment = s.segment AND i.indid > 0 AND i.status2 & 2 = 2 AND i.status & 2048 = 2048";

    /// <summary>
    /// Triggers are matched to their table through tr.deltrig. The owner is an exact match on {1}
    /// rather than a LIKE pattern, and the Table column echoes {2}.
    /// </summary>
    private const string triggerEnumerationSql = "SELECT"
                                               + "   [Catalog] = '{0}', "
                                               + "   [Schema] = ru.name, "
                                               + "   [Table] = '{2}', "
                                               + "   [Name] = tr.name "
                                               + "FROM"
                                               + "   {0}.dbo.sysobjects tr, {0}.dbo.sysobjects tb, {0}.dbo.sysusers ru, {0}.dbo.sysusers tu "
                                               + "WHERE"
                                               + "   tr.type='TR' and tr.deltrig = tb.id and tu.uid = tb.uid and ru.name = '{1}' and tb.name='{2}' and ru.uid = tu.uid";

    /// <summary>
    /// Has the same shape as pkEnumerationSql, and its rows likewise pass through
    /// EnumerateIndexObject to get their column lists.
    /// </summary>
    private const string ucEnumerationSql = "SELECT"
                                          + "   [Catalog] = '{0}', "
                                          + "   [Schema] = u.name, "
                                          + "   [Table] = '{2}', "
                                          + "   [Name] = i.name "
                                          + "FROM"
                                          + "   {0}.dbo.sysusers u, {0}.dbo.sysindexes i, {0}.dbo.syssegments s, {0}.dbo.sysobjects o "
                                          + "WHERE"
                                          + "   i.id = object_id('{1}.{2}') "
                                          + "AND i.id = o.id AND o.uid = u.uid AND i.segment = s.segment AND i.indid > 0 AND i.status2 & 2 = 2 AND i.status & 2048 <> 2048";

    /// <summary>
    /// Functions are objects of type SF whose owner matches the {1} pattern.
    /// </summary>
    private const string udfEnumerationSql = "SELECT"
                                           + "   [Catalog] = '{0}', "
                                           + "   [Schema] = u.name, "
                                           + "   [Name] = o.name "
                                           + "FROM"
                                           + "   {0}.dbo.sysusers u, {0}.dbo.sysobjects o "
                                           + "WHERE"
                                           + "   u.uid = o.uid AND u.name like '{1}' AND o.type='SF'";

    /// <summary>
    /// Mirrors spParaEnumerationSql but echoes {2} as UserDefinedFunction instead of
    /// StoredProcedure.
    /// </summary>
    private const string udfParaEnumerationSql = "SELECT"
                                               + "   [Catalog] = '{0}', "
                                               + "   [Schema] = u.name, "
                                               + "   [UserDefinedFunction] = '{2}', "
                                               + "   [Name] = c.name, "
                                               + "   [Ordinal] = c.colid, "
                                               + "   [SystemType] = t.name, "
                                               + "   [Length] = c.length, "
                                               + "   [Precision] = (CASE WHEN c.prec = NULL THEN 0 ELSE c.prec END), "
                                               + "   [Scale] = (CASE WHEN c.scale = NULL THEN 0 ELSE c.scale END), "
                                               + "   [IsOutput] = c.status2 "
                                               + "FROM"
                                               + "   {0}.dbo.sysusers u, {0}.dbo.sysobjects o, {0}.dbo.syscolumns c JOIN {0}.dbo.systypes t ON c.usertype = t.usertype "
                                               + "WHERE"
                                               + "   c.id = object_id('{1}.{2}') AND c.id = o.id AND o.uid = u.uid";

    /// <summary>
    /// Lists types with usertype 100 or more, each paired as BaseType with the row of the same type
    /// code that has the smallest usertype. The MIN subquery reads an unqualified systypes, so it
    /// uses the current database: the USE target when FormatSQL2 wraps the query, otherwise the
    /// connection's database.
    /// </summary>
    private const string udtEnumerationSql = "SELECT"
                                           + "   [Catalog] = '{0}', "
                                           + "   [Schema] = u.name, "
                                           + "   [Name] = t.name, "
                                           + "   [BaseType] = t1.name "
                                           + "FROM"
                                           + "   {0}.dbo.systypes t, {0}.dbo.sysusers u, {0}.dbo.systypes t1 "
                                           + "WHERE"
                                           + "   t.uid = u.uid AND u.name like '{1}' AND t1.usertype = ( SELECT MIN(usertype) FROM systypes WHERE type = t.type ) AND t.type = t1.type AND t.usertype >= 100";

    /// <summary>
    /// Views are objects of type V, excluding those with the sysstat2 bit that
    /// proxyTableEnumerationSql requires.
    /// </summary>
    private const string viewEnumerationSql = "SELECT"
                                            + "   [Catalog] = '{0}', "
                                            + "   [Schema] = u.name, "
                                            + "   [Name] = o.name, "
                                            + "   [Type] = o.type "
                                            + "FROM"
                                            + "   {0}.dbo.sysobjects o, {0}.dbo.sysusers u "
                                            + "WHERE"
                                            + "   o.uid = u.uid AND u.name like '{1}' AND o.type = 'V' "
                                            + "AND ((o.sysstat2&1024)<>1024)";

    /// <summary>
    /// Same as columnEnumerationSql, with {2} naming the view and the third column labelled View.
    /// </summary>
    private const string vcEnumerationSql = "SELECT"
                                          + "   [Catalog] = '{0}', "
                                          + "   [Schema] = u.name, "
                                          + "   [View] = o.name, "
                                          + "   [Name] = c.name, "
                                          + "   [Ordinal] = c.colid, "
                                          + "   [SystemType] = isnull(x.xtname, isnull(get_xtypename(c.xtype,c.xdbid), t.name)), "
                                          + "   [Length] = c.length, "
                                          + "   [Precision] = (CASE WHEN c.prec = NULL THEN 0 ELSE c.prec END), "
                                          + "   [Scale] = (CASE WHEN c.scale = NULL THEN 0 ELSE c.scale END), "
                                          + "   [Nullable] = (CASE WHEN c.status&8=8 THEN 'YES' ELSE 'NO' END), "
                                          + "   [Default] = c1.text "
                                          + "FROM"
                                          + "   {0}.dbo.syscolumns c, {0}.dbo.sysobjects o, {0}.dbo.sysusers u, {0}.dbo.syscomments c1, {0}.dbo.sysprocedures p, {0}.dbo.systypes t, {0}.dbo.sysxtypes x "
                                          + "WHERE"
                                          + "   o.uid = u.uid AND u.name like '{1}' AND o.name = '{2}' "
                                          + "AND c.id = o.id AND c.cdefault *= c1.id AND c.cdefault *= p.id AND p.sequence = 0 AND c.usertype *= t.usertype AND c.xtype *= x.xtid";

    /// <summary>
    /// Lists objects of type IT whose deltrig points at the view resolved from {1}.{2}; the View
    /// column echoes {2}.
    /// </summary>
    private const string iotEnumerationSql = "SELECT"
                                           + "   [Catalog] = '{0}', "
                                           + "   [Schema] = u.name, "
                                           + "   [View] = '{2}', "
                                           + "   [Name] = o.name "
                                           + "FROM"
                                           + "   {0}.dbo.sysobjects o, {0}.dbo.sysusers u "
                                           + "WHERE"
                                           + "   o.type='IT' AND o.deltrig = object_id('{1}.{2}') AND o.uid = u.uid";

    /// <summary>
    /// Pairs two sysattributes rows that share object_cinfo, one of object type P and one of WF.
    /// Name, WSDL text and method are cut to 30, 120 and 40 characters. Only {0} is used, so rows
    /// are not filtered by schema or name.
    /// </summary>
    private const string wsAsTableEnumerationSql = "SELECT"
                                                 + "   [Catalog] = '{0}', "
                                                 + "   [Schema] = convert(varchar(30), user_name(sa2.object_info1)), "
                                                 + "   [Name] = substring (object_name(sa1.object),1,30), "
                                                 + "   [WsdlURI] = convert (varchar(120),sa2.text_value), "
                                                 + "   [Method] = substring (sa1.char_value,1,40), "
                                                 + "   [Timeout] = sa1.object_info1 "
                                                 + "FROM"
                                                 + "   {0}.dbo.sysattributes sa1, {0}.dbo.sysattributes sa2 "
                                                 + "WHERE"
                                                 + "   sa1.class=18 AND sa1.char_value!= null AND sa1.object_cinfo = sa2.object_cinfo AND sa1.object_type='P' AND sa2.object_type='WF'";

    /// <summary>
    /// Reads an unqualified systypes in whichever database is current, since this template runs
    /// without FormatSQL2. It keeps usertype values from 1 to 99 and excludes the listed names.
    /// </summary>
    private const string dataTypeEnumerationSql = "SELECT"
                                                + "   [Name] = name "
                                                + "FROM"
                                                + "   systypes "
                                                + "WHERE"
                                                + "   usertype < 100 AND usertype > 0 AND name NOT IN ('bigdatetimen', 'bigtimen', 'floatn', 'datetimn', 'numericn', 'decimaln', 'moneyn', 'intn', 'daten', 'timen', 'uintn')";

    /// <summary>
    /// The fifth column is the YES/NO text that EnumerateTableUniqueKey turns into IsPrimary, and
    /// columns 0–3 are read by position.
    /// </summary>
    private const string ukEnumerationSql = "SELECT"
                                          + "   [Catalog] = '{0}', "
                                          + "   [Schema] = u.name, "
                                          + "   [Table] = '{2}', "
                                          + "   [Name] = i.name, "
                                          + "   [IsPrimary] = (CASE WHEN i.status & 2048 = 2048 THEN 'YES' ELSE 'NO' END)" 
                                          + "FROM"
                                          + "   {0}.dbo.sysusers u, {0}.dbo.sysindexes i, {0}.dbo.syssegments s, {0}.dbo.sysobjects o "
                                          + "WHERE"
                                          + "   i.id = object_id('{1}.{2}') "
                                          + "AND i.id = o.id AND o.uid = u.uid AND i.segment = s.segment AND i.indid > 0 AND i.status2 & 2 = 2";
  }
}
