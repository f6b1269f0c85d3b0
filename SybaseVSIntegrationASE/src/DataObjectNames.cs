// The data object type names that AseDataObjectEnumerator answers for, and the column names of the
// tables it builds itself (the same names as the columns of its enumeration SQL).
namespace Sybase.VSIntegration.ASE {
  internal static class DataObjectTypeName {
    public const string Root = "Root";
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Default = "Default";
    public const string ProxyTable = "ProxyTable";
    public const string Rule = "Rule";
    public const string StoredProcedure = "StoredProcedure";
    public const string StoredProcedureParameter = "StoredProcedureParameter";
    public const string StoredProcedureColumn = "StoredProcedureColumn";
    public const string Table = "Table";
    public const string Column = "Column";
    public const string CheckConstraint = "CheckConstraint";
    public const string ForeignKey = "ForeignKey";
    public const string Index = "Index";
    public const string PrimaryKey = "PrimaryKey";
    public const string Trigger = "Trigger";
    public const string UniqueConstraint = "UniqueConstraint";
    public const string UserDefinedFunction = "UserDefinedFunction";
    public const string UserDefinedFunctionParameter = "UserDefinedFunctionParameter";
    public const string UserDefinedType = "UserDefinedType";
    public const string View = "View";
    public const string ViewColumn = "ViewColumn";
    public const string InsteadOfTrigger = "InsteadOfTrigger";
    public const string WebServicesAsTable = "WebServicesAsTable";
    public const string DataType = "DataType";
    public const string TableUniqueKey = "TableUniqueKey";
    public const string TableUniqueKeyColumn = "TableUniqueKeyColumn";
    public const string TableForeignKey = "TableForeignKey";
    public const string TableForeignKeyColumn = "TableForeignKeyColumn";
  }

  internal static class StoredProcedureColumn {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string StoredProcedure = "StoredProcedure";
    public const string Name = "Name";
    public const string Ordinal = "Ordinal";
    public const string ProviderType = "ProviderType";
    public const string FrameworkType = "FrameworkType";
    public const string Length = "Length";
    public const string Precision = "Precision";
    public const string Scale = "Scale";
    public const string Nullable = "Nullable";
  }

  internal static class ForeignKey {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Table = "Table";
    public const string Name = "Name";
    public const string ReferencedTableCatalog = "ReferencedTableCatalog";
    public const string ReferencedTableSchema = "ReferencedTableSchema";
    public const string ReferencedTableName = "ReferencedTableName";
    public const string ReferencedTableColumns = "ReferencedTableColumns";
  }

  internal static class Index {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Table = "Table";
    public const string Name = "Name";
    public const string ReferredColumns = "ReferredColumns";
  }

  internal static class TableUniqueKey {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Table = "Table";
    public const string Name = "Name";
    public const string IsPrimary = "IsPrimary";
  }

  internal static class TableUniqueKeyColumn {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Table = "Table";
    public const string TableUniqueKey = "TableUniqueKey";
    public const string Name = "Name";
    public const string Ordinal = "Ordinal";
  }

  internal static class TableForeignKey {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Table = "Table";
    public const string Name = "Name";
    public const string ReferencedTableSchema = "ReferencedTableSchema";
    public const string ReferencedTable = "ReferencedTable";
  }

  internal static class TableForeignKeyColumn {
    public const string Catalog = "Catalog";
    public const string Schema = "Schema";
    public const string Table = "Table";
    public const string TableForeignKey = "TableForeignKey";
    public const string Name = "Name";
    public const string ReferencedColumn = "ReferencedColumn";
    public const string Ordinal = "Ordinal";
  }
}
