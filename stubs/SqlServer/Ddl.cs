// Stand-in for Microsoft SQL Server (see Program.cs): the schema changes that CREATE, ALTER, DROP
// and ENABLE make to a database of the catalog, with the errors SQL Server gives for them.
using System;
using System.Collections.Generic;
using System.Linq;

namespace SqlServer
{
    public static class Ddl
    {
        public class NewColumn
        {
            public string Name;
            public string Type;
            public int? Length;
            public int? Scale;
            public bool Nullable = true;
            public string Constraint;
            public string Default;
        }

        private static int Schema(DatabaseDef db, string[] name)
        {
            string schema = name.Length > 1 ? name[name.Length - 2] : "dbo";
            int? id = db.SchemaId(schema);
            if (id == null)
                throw new SqlError(2760, string.Format("The specified schema name \"{0}\" either does not exist or you do not have permission to use it.", schema));
            return id.Value;
        }

        private static void CheckFree(DatabaseDef db, int schemaId, string name)
        {
            if (db.Find(db.SchemaName(schemaId), name) != null)
                throw new SqlError(2714, string.Format("There is already an object named '{0}' in the database.", name));
        }

        private static ObjectDef Table(DatabaseDef db, string[] name)
        {
            ObjectDef table = db.Find(name.Length > 1 ? name[name.Length - 2] : "dbo", name.Last());
            return table != null && table.XType == "U" ? table : null;
        }

        private static ObjectDef ExistingTable(DatabaseDef db, string[] name)
        {
            ObjectDef table = Table(db, name);
            if (table == null)
                throw new SqlError(4902, string.Format("Cannot find the object \"{0}\" because it does not exist or you do not have permissions.", name.Last()));
            return table;
        }

        public static void CreateSchema(DatabaseDef db, string name)
        {
            if (db.SchemaId(name) != null)
                throw new SqlError(2714, string.Format("There is already an object named '{0}' in the database.", name));
            db.Schemas.Add(Math.Max(5, db.Schemas.Keys.Max() + 1), name);
        }

        public static void DropSchema(DatabaseDef db, string name)
        {
            int? id = db.SchemaId(name);
            if (id == null)
                throw new SqlError(3701, string.Format("Cannot drop the schema '{0}', because it does not exist or you do not have permission.", name), 11);
            ObjectDef user = db.Objects.FirstOrDefault(o => o.SchemaId == id);
            if (user != null)
                throw new SqlError(3729, string.Format("Cannot drop schema '{0}' because it is being referenced by object '{1}'.", name, user.Name));
            db.Schemas.Remove(id.Value);
        }

        public static void CreateTable(DatabaseDef db, string[] name, List<NewColumn> columns)
        {
            int schemaId = Schema(db, name);
            CheckFree(db, schemaId, name.Last());
            ObjectDef table = new ObjectDef { Id = db.NextId++, Name = name.Last(), XType = "U", SchemaId = schemaId };
            db.Objects.Add(table);
            try
            {
                AddColumns(db, name, columns);
            }
            catch (SqlError)
            {
                db.Objects.RemoveAll(o => o == table || o.ParentId == table.Id);
                throw;
            }
        }

        public static void AddColumns(DatabaseDef db, string[] name, List<NewColumn> columns)
        {
            ObjectDef table = ExistingTable(db, name);
            foreach (NewColumn c in columns)
            {
                if (table.Columns.Any(x => string.Equals(x.Name, c.Name, StringComparison.OrdinalIgnoreCase)))
                    throw new SqlError(2705, string.Format("Column names in each table must be unique. Column name '{0}' in table '{1}' is specified more than once.", c.Name, table.Name));
                ColumnDef column = Catalog.MakeColumn(c.Name, c.Type, c.Length, c.Scale);
                column.Nullable = c.Nullable;
                if (c.Default != null)
                {
                    string constraint = c.Constraint ?? string.Format("DF__{0}__{1}__{2:X8}", table.Name, c.Name, db.NextId);
                    CheckFree(db, table.SchemaId, constraint);
                    db.Objects.Add(new ObjectDef { Id = db.NextId++, Name = constraint, XType = "D", SchemaId = table.SchemaId, ParentId = table.Id, Column = c.Name, Definition = c.Default });
                }
                table.Columns.Add(column);
            }
        }

        public static void DropConstraint(DatabaseDef db, string[] name, string constraint)
        {
            ObjectDef table = ExistingTable(db, name);
            ObjectDef d = db.Objects.FirstOrDefault(o => o.XType == "D" && o.ParentId == table.Id && string.Equals(o.Name, constraint, StringComparison.OrdinalIgnoreCase));
            if (d == null)
                throw new SqlError(3728, string.Format("'{0}' is not a constraint.", constraint));
            db.Objects.Remove(d);
        }

        public static void DropColumn(DatabaseDef db, string[] name, string column)
        {
            ObjectDef table = ExistingTable(db, name);
            ColumnDef c = table.Columns.FirstOrDefault(x => string.Equals(x.Name, column, StringComparison.OrdinalIgnoreCase));
            if (c == null)
                throw new SqlError(4924, string.Format("ALTER TABLE DROP COLUMN failed because column '{0}' does not exist in table '{1}'.", column, table.Name));
            ObjectDef d = db.Objects.FirstOrDefault(o => o.XType == "D" && o.ParentId == table.Id && string.Equals(o.Column, column, StringComparison.OrdinalIgnoreCase));
            if (d != null)
                throw new SqlError(5074, string.Format("The object '{0}' is dependent on column '{1}'.", d.Name, column));
            table.Columns.Remove(c);
        }

        public static void DropTable(DatabaseDef db, string[] name)
        {
            ObjectDef table = Table(db, name);
            if (table == null)
                throw new SqlError(3701, string.Format("Cannot drop the table '{0}', because it does not exist or you do not have permission.", string.Join(".", name)), 11);
            db.Objects.RemoveAll(o => o == table || o.ParentId == table.Id);
        }

        public static void CreateTrigger(DatabaseDef db, string name, string[] tableName, List<string> events, string body)
        {
            ObjectDef table = Table(db, tableName);
            if (table == null)
                throw new SqlError(8197, string.Format("The object '{0}' does not exist or is invalid for this operation.", string.Join(".", tableName)));
            foreach (string e in events)
                if (!new[] { "INSERT", "UPDATE", "DELETE" }.Contains(e.ToUpperInvariant()))
                    throw new SqlError(102, string.Format("Incorrect syntax near '{0}'.", e), 15);
            CheckFree(db, table.SchemaId, name);
            db.Objects.Add(new ObjectDef { Id = db.NextId++, Name = name, XType = "TR", SchemaId = table.SchemaId, ParentId = table.Id, Definition = body });
        }

        public static void DropTrigger(DatabaseDef db, string[] name)
        {
            ObjectDef trigger = db.Find(name.Length > 1 ? name[name.Length - 2] : "dbo", name.Last());
            if (trigger == null || trigger.XType != "TR")
                throw new SqlError(3701, string.Format("Cannot drop the trigger '{0}', because it does not exist or you do not have permission.", string.Join(".", name)), 11);
            db.Objects.Remove(trigger);
        }

        public static void CreateDdlTrigger(DatabaseDef db, string name, List<string> events, string body)
        {
            if (db.FindDdlTrigger(name) != null)
                throw new SqlError(2714, string.Format("There is already an object named '{0}' in the database.", name));
            db.DdlTriggers.Add(new DdlTriggerDef { Id = db.NextId++, Name = name, Events = events, Definition = body });
        }

        public static void EnableDdlTrigger(DatabaseDef db, string name)
        {
            DdlTriggerDef trigger = db.FindDdlTrigger(name);
            if (trigger == null)
                throw new SqlError(1088, string.Format("Cannot find the object \"{0}\" because it does not exist or you do not have permissions.", name));
            trigger.Disabled = false;
        }

        public static void DropDdlTrigger(DatabaseDef db, string name)
        {
            if (db.DdlTriggers.RemoveAll(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)) == 0)
                throw new SqlError(3701, string.Format("Cannot drop the trigger '{0}', because it does not exist or you do not have permission.", name), 11);
        }
    }
}
