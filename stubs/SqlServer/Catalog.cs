// Stand-in for Microsoft SQL Server (see Program.cs): the catalog that the stand-in keeps in
// memory, with its system tables built from it on demand.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SqlServer
{
    /// <summary>A SQL Server error, sent to the client as an ERROR token.</summary>
    public class SqlError : Exception
    {
        public readonly int Number;
        public readonly byte Class;

        public SqlError(int number, string message, byte errorClass = 16) : base(message)
        {
            Number = number;
            Class = errorClass;
        }
    }

    /// <summary>A result column type: the TDS type name and its size (characters or bytes).</summary>
    public class SqlType
    {
        public readonly string Name;
        public readonly int Size;

        public SqlType(string name, int size) { Name = name; Size = size; }

        public static readonly SqlType Int = new SqlType("int", 4);
        public static readonly SqlType SmallInt = new SqlType("smallint", 2);
        public static readonly SqlType TinyInt = new SqlType("tinyint", 1);
        public static readonly SqlType SysName = new SqlType("nvarchar", 128);

        public bool IsString { get { return Name.EndsWith("char"); } }
    }

    public class ColumnDef
    {
        public string Name;
        public string Type;
        public short Length;
        public short Precision;
        public byte Scale;
        public bool Nullable = true;

        public ColumnDef Clone() { return (ColumnDef)MemberwiseClone(); }
    }

    /// <summary>A row of sysObjects: a table (U), trigger (TR) or default constraint (D).</summary>
    public class ObjectDef
    {
        public int Id;
        public string Name;
        public string XType;
        public int SchemaId;
        public int ParentId;
        public List<ColumnDef> Columns = new List<ColumnDef>();
        public string Column;
        public string Definition;

        public ObjectDef Clone()
        {
            ObjectDef copy = (ObjectDef)MemberwiseClone();
            copy.Columns = Columns.Select(c => c.Clone()).ToList();
            return copy;
        }
    }

    /// <summary>A database-level DDL trigger: it stands in sys.triggers, not in sysObjects.</summary>
    public class DdlTriggerDef
    {
        public int Id;
        public string Name;
        public List<string> Events;
        public string Definition;
        public bool Disabled;

        public DdlTriggerDef Clone() { return (DdlTriggerDef)MemberwiseClone(); }
    }

    public class DatabaseDef
    {
        public int Id;
        public string Name;
        public Dictionary<int, string> Schemas = new Dictionary<int, string>();
        public List<ObjectDef> Objects = new List<ObjectDef>();
        public List<DdlTriggerDef> DdlTriggers = new List<DdlTriggerDef>();
        public int NextId = 1000;

        public DatabaseDef(int id, string name)
        {
            Id = id;
            Name = name;
            Schemas.Add(1, "dbo");
            Schemas.Add(4, "sys");
            Schemas.Add(3, "INFORMATION_SCHEMA");
        }

        public DatabaseDef Clone()
        {
            DatabaseDef copy = (DatabaseDef)MemberwiseClone();
            copy.Schemas = new Dictionary<int, string>(Schemas);
            copy.Objects = Objects.Select(o => o.Clone()).ToList();
            copy.DdlTriggers = DdlTriggers.Select(t => t.Clone()).ToList();
            return copy;
        }

        public int? SchemaId(string name)
        {
            foreach (KeyValuePair<int, string> s in Schemas)
                if (string.Equals(s.Value, name, StringComparison.OrdinalIgnoreCase))
                    return s.Key;
            return null;
        }

        public string SchemaName(int id)
        {
            string name;
            return Schemas.TryGetValue(id, out name) ? name : null;
        }

        public ObjectDef Find(string schema, string name)
        {
            int? schemaId = SchemaId(schema ?? "dbo");
            return Objects.FirstOrDefault(o => o.SchemaId == schemaId && string.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public DdlTriggerDef FindDdlTrigger(string name)
        {
            return DdlTriggers.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>A system table built from the catalog: named columns, their types and the rows.</summary>
    public class VTable
    {
        public string[] Columns;
        public SqlType[] Types;
        public List<object[]> Rows = new List<object[]>();

        public VTable(string[] columns, SqlType[] types) { Columns = columns; Types = types; }

        public int IndexOf(string column)
        {
            return Array.FindIndex(Columns, c => string.Equals(c, column, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class Catalog
    {
        public List<DatabaseDef> Databases = new List<DatabaseDef>();

        /// <summary>Type name, storage length, precision and scale of SQL Server's fixed-size types.</summary>
        private static readonly Dictionary<string, int[]> FixedTypes = new Dictionary<string, int[]>(StringComparer.OrdinalIgnoreCase)
        {
            { "bigint", new[] { 127, 8, 19, 0 } }, { "bit", new[] { 104, 1, 1, 0 } },
            { "datetime", new[] { 61, 8, 23, 3 } }, { "float", new[] { 62, 8, 53, 0 } },
            { "image", new[] { 34, 16, 0, 0 } }, { "int", new[] { 56, 4, 10, 0 } },
            { "money", new[] { 60, 8, 19, 4 } }, { "ntext", new[] { 99, 16, 0, 0 } },
            { "real", new[] { 59, 4, 24, 0 } }, { "smalldatetime", new[] { 58, 4, 16, 0 } },
            { "smallint", new[] { 52, 2, 5, 0 } }, { "smallmoney", new[] { 122, 4, 10, 4 } },
            { "sql_variant", new[] { 98, 8016, 0, 0 } }, { "text", new[] { 35, 16, 0, 0 } },
            { "timestamp", new[] { 189, 8, 0, 0 } }, { "tinyint", new[] { 48, 1, 3, 0 } },
            { "uniqueidentifier", new[] { 36, 16, 0, 0 } }, { "xml", new[] { 241, -1, 0, 0 } },
        };

        /// <summary>xtype of the types that take a length, and the bytes a character takes.</summary>
        private static readonly Dictionary<string, int[]> SizedTypes = new Dictionary<string, int[]>(StringComparer.OrdinalIgnoreCase)
        {
            { "binary", new[] { 173, 1 } }, { "char", new[] { 175, 1 } }, { "nchar", new[] { 239, 2 } },
            { "nvarchar", new[] { 231, 2 } }, { "varbinary", new[] { 165, 1 } }, { "varchar", new[] { 167, 1 } },
            { "decimal", new[] { 106, 0 } }, { "numeric", new[] { 108, 0 } },
        };

        public Catalog()
        {
            foreach (string name in new[] { "master", "tempdb", "model", "msdb" })
                Databases.Add(new DatabaseDef(Databases.Count + 1, name));
        }

        public Catalog Clone()
        {
            Catalog copy = new Catalog();
            copy.Databases = Databases.Select(d => d.Clone()).ToList();
            return copy;
        }

        public DatabaseDef Database(string name)
        {
            return Databases.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Makes a column as SQL Server stores it in sysColumns, from its declared type.</summary>
        public static ColumnDef MakeColumn(string name, string type, int? length, int? scale)
        {
            int[] info;
            ColumnDef column = new ColumnDef { Name = name, Type = type.ToLowerInvariant() };
            if (FixedTypes.TryGetValue(type, out info))
            {
                column.Length = (short)info[1];
                column.Precision = (short)info[2];
                column.Scale = (byte)info[3];
            }
            else if (SizedTypes.TryGetValue(type, out info) && info[1] == 0)
            {
                int precision = length ?? 18;
                column.Precision = (short)precision;
                column.Scale = (byte)(scale ?? 0);
                column.Length = (short)(precision < 10 ? 5 : precision < 20 ? 9 : precision < 29 ? 13 : 17);
            }
            else if (SizedTypes.TryGetValue(type, out info))
            {
                int count = length ?? 1;
                column.Precision = (short)count;
                column.Length = (short)(count == -1 ? -1 : count * info[1]);
            }
            else
                throw new SqlError(2715, string.Format("Column, parameter, or variable #1: Cannot find data type {0}.", type));
            return column;
        }

        private static int XType(string type)
        {
            int[] info;
            return FixedTypes.TryGetValue(type, out info) || SizedTypes.TryGetValue(type, out info) ? info[0] : 0;
        }

        /// <summary>Builds the named system table of the given database.</summary>
        public VTable SystemTable(string name, DatabaseDef db)
        {
            SqlType id = SqlType.Int;
            VTable t;
            switch (name.ToLowerInvariant())
            {
                case "sysdatabases":
                    t = new VTable(new[] { "name", "dbid" }, new[] { SqlType.SysName, SqlType.SmallInt });
                    foreach (DatabaseDef d in Databases)
                        t.Rows.Add(new object[] { d.Name, (short)d.Id });
                    return t;
                case "sysobjects":
                    t = new VTable(new[] { "name", "id", "xtype", "uid", "parent_obj" },
                        new[] { SqlType.SysName, id, new SqlType("char", 2), SqlType.SmallInt, id });
                    foreach (ObjectDef o in db.Objects)
                        t.Rows.Add(new object[] { o.Name, o.Id, o.XType.PadRight(2), (short)o.SchemaId, o.ParentId });
                    return t;
                case "syscolumns":
                    t = new VTable(new[] { "name", "id", "xtype", "length", "prec", "xscale", "colid", "isnullable" },
                        new[] { SqlType.SysName, id, SqlType.TinyInt, SqlType.SmallInt, SqlType.SmallInt, SqlType.TinyInt, SqlType.SmallInt, id });
                    foreach (ObjectDef o in db.Objects.Where(o => o.XType == "U"))
                        for (int i = 0; i < o.Columns.Count; i++)
                        {
                            ColumnDef c = o.Columns[i];
                            t.Rows.Add(new object[] { c.Name, o.Id, (byte)XType(c.Type), c.Length, c.Precision, c.Scale, (short)(i + 1), c.Nullable ? 1 : 0 });
                        }
                    return t;
                case "systypes":
                    t = new VTable(new[] { "name", "xtype", "length" }, new[] { SqlType.SysName, SqlType.TinyInt, SqlType.SmallInt });
                    foreach (string type in FixedTypes.Keys.Concat(SizedTypes.Keys).OrderBy(k => k))
                        t.Rows.Add(new object[] { type, (byte)XType(type), MakeColumn("", type, null, null).Length });
                    t.Rows.Add(new object[] { "sysname", (byte)XType("nvarchar"), (short)256 });
                    return t;
                case "sys.schemas":
                    t = new VTable(new[] { "name", "schema_id", "principal_id" }, new[] { SqlType.SysName, id, id });
                    foreach (KeyValuePair<int, string> s in db.Schemas)
                        t.Rows.Add(new object[] { s.Value, s.Key, 1 });
                    return t;
                case "sys.triggers":
                    t = new VTable(new[] { "name", "object_id", "parent_class", "parent_id", "is_disabled" },
                        new[] { SqlType.SysName, id, SqlType.TinyInt, id, new SqlType("bit", 1) });
                    foreach (DdlTriggerDef d in db.DdlTriggers)
                        t.Rows.Add(new object[] { d.Name, d.Id, (byte)0, 0, d.Disabled });
                    foreach (ObjectDef o in db.Objects.Where(o => o.XType == "TR"))
                        t.Rows.Add(new object[] { o.Name, o.Id, (byte)1, o.ParentId, false });
                    return t;
            }
            throw new SqlError(208, string.Format("Invalid object name '{0}'.", name));
        }
    }
}
