// Stand-in for SQL Server Management Objects (SMO), written for this project (see Common.cs).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Sdk.Sfc;

namespace Microsoft.SqlServer.Management.Smo
{
    public interface IScriptable
    {
        StringCollection Script(ScriptingOptions scriptingOptions);
    }

    public class ScriptingOptions
    {
        public bool ExtendedProperties { get; set; }
        public bool IncludeDatabaseRoleMemberships { get; set; }
    }

    public class SmoException : Exception
    {
        public SmoException(string message) : base(message)
        {
        }
    }

    /// <summary>
    /// An object of the server. It knows its parent, its row of the catalog, the levels by which
    /// the extended-property procedures name it, and the database it lives in.
    /// </summary>
    public abstract class SqlSmoObject : IScriptable
    {
        private ExtendedPropertyCollection extendedProperties;
        private readonly Dictionary<string, object> collections = new Dictionary<string, object>();

        internal SqlSmoObject ParentObject { get; set; }
        internal DataRow Row { get; set; }

        public Urn Urn
        {
            get { return new Urn(UrnPath); }
        }

        internal virtual string UrnPath
        {
            get { return ParentObject.UrnPath + "/" + UrnSegment; }
        }

        internal virtual string UrnSegment
        {
            get { return GetType().Name; }
        }

        internal virtual Server OwnerServer
        {
            get { return ParentObject.OwnerServer; }
        }

        internal virtual Database OwnerDatabase
        {
            get { return ParentObject.OwnerDatabase; }
        }

        internal ServerConnection Connection
        {
            get { return OwnerServer.ConnectionContext; }
        }

        /// <summary>
        /// The level0 to level2 type and name pairs of sp_addextendedproperty for this object.
        /// </summary>
        internal virtual string[] Levels
        {
            get { throw new SmoException(GetType().Name + " has no extended properties."); }
        }

        public ExtendedPropertyCollection ExtendedProperties
        {
            get
            {
                if (extendedProperties == null)
                {
                    extendedProperties = new ExtendedPropertyCollection(this);
                }
                return extendedProperties;
            }
        }

        internal T Get<T>(string column)
        {
            if (Row == null || !Row.Table.Columns.Contains(column) || Row.IsNull(column))
            {
                return default(T);
            }
            return (T)Convert.ChangeType(Row[column], typeof(T));
        }

        internal bool Flag(string column)
        {
            return Get<bool>(column);
        }

        /// <summary>
        /// The objects the query lists, read once per parent; @parent is this object's id.
        /// </summary>
        internal SmoCollection<T> Collect<T>(string sql) where T : NamedSmoObject, new()
        {
            lock (collections)
            {
                object collection;
                if (!collections.TryGetValue(sql, out collection))
                {
                    object[] parameters = sql.Contains("@parent") ? new object[] { "@parent", Get<int>("id") } : new object[0];
                    collection = new SmoCollection<T>(this, Connection.ExecuteWithResults(OwnerDatabase == null ? "master" : OwnerDatabase.Name, sql, parameters));
                    collections[sql] = collection;
                }
                return (SmoCollection<T>)collection;
            }
        }

        /// <summary>
        /// Writes the extended properties added or changed since they were read.
        /// </summary>
        public virtual void Alter()
        {
            if (extendedProperties != null)
            {
                extendedProperties.Write();
            }
        }

        public virtual StringCollection Script(ScriptingOptions scriptingOptions)
        {
            StringCollection script = new StringCollection();
            script.AddRange(CreateScript().ToArray());
            if (scriptingOptions != null && scriptingOptions.IncludeDatabaseRoleMemberships)
            {
                script.AddRange(ScriptMemberships().ToArray());
            }
            if (scriptingOptions != null && scriptingOptions.ExtendedProperties)
            {
                foreach (SqlSmoObject owner in PropertyOwners())
                {
                    foreach (ExtendedProperty property in owner.ExtendedProperties)
                    {
                        script.Add(property.AddStatement());
                    }
                }
            }
            return script;
        }

        /// <summary>
        /// The statements that create the object.
        /// </summary>
        internal virtual IEnumerable<string> CreateScript()
        {
            throw new SmoException("The SMO stand-in cannot script a " + GetType().Name + ".");
        }

        /// <summary>
        /// The role memberships of a principal.
        /// </summary>
        internal virtual IEnumerable<string> ScriptMemberships()
        {
            yield break;
        }

        /// <summary>
        /// The objects whose extended properties a script of this object carries.
        /// </summary>
        internal virtual IEnumerable<SqlSmoObject> PropertyOwners()
        {
            yield return this;
        }

        internal static string Bracket(string name)
        {
            return "[" + name.Replace("]", "]]") + "]";
        }
    }

    public abstract class NamedSmoObject : SqlSmoObject
    {
        public string Name
        {
            get { return Get<string>("name"); }
        }

        public int ID
        {
            get { return Get<int>("id"); }
        }

        public bool IsSystemObject
        {
            get { return Flag("is_system"); }
        }

        internal override string UrnSegment
        {
            get { return GetType().Name + "[@Name='" + Urn.Quote(Name) + "']"; }
        }

        /// <summary>
        /// The extended-property level of an object that is not in a schema: level0 only.
        /// </summary>
        internal virtual string LevelType
        {
            get { throw new SmoException(GetType().Name + " has no extended properties."); }
        }

        internal override string[] Levels
        {
            get
            {
                NamedSmoObject parent = ParentObject as NamedSmoObject;
                if (parent == null || parent is Database)
                {
                    return new[] { LevelType, Name };
                }
                return parent.Levels.Concat(new[] { LevelType, Name }).ToArray();
            }
        }

        public override string ToString()
        {
            return Name;
        }
    }

    public abstract class ScriptSchemaObjectBase : NamedSmoObject
    {
        public string Schema
        {
            get { return Get<string>("schema"); }
        }

        internal override string UrnSegment
        {
            get { return GetType().Name + "[@Name='" + Urn.Quote(Name) + "' and @Schema='" + Urn.Quote(Schema) + "']"; }
        }

        internal override string[] Levels
        {
            get { return new[] { "SCHEMA", Schema, LevelType, Name }; }
        }

        internal string FullName
        {
            get { return Bracket(Schema) + "." + Bracket(Name); }
        }
    }

    /// <summary>
    /// A view, procedure, function or trigger: its script is the text it was created with.
    /// </summary>
    public abstract class ModuleObject : ScriptSchemaObjectBase
    {
        public bool IsEncrypted
        {
            get { return Flag("is_encrypted"); }
        }

        internal override IEnumerable<string> CreateScript()
        {
            return ModuleScript(this);
        }

        internal static IEnumerable<string> ModuleScript(NamedSmoObject module)
        {
            DataTable text = module.Connection.ExecuteWithResults(module.OwnerDatabase.Name,
                "SELECT definition, uses_ansi_nulls, uses_quoted_identifier FROM sys.sql_modules WHERE object_id = @id", "@id", module.ID);
            if (text.Rows.Count == 0 || text.Rows[0].IsNull("definition"))
            {
                yield break;
            }
            yield return "SET ANSI_NULLS " + (Equals(text.Rows[0]["uses_ansi_nulls"], true) ? "ON" : "OFF");
            yield return "SET QUOTED_IDENTIFIER " + (Equals(text.Rows[0]["uses_quoted_identifier"], true) ? "ON" : "OFF");
            yield return (string)text.Rows[0]["definition"];
        }
    }

    public abstract class TableViewBase : ModuleObject
    {
        public SmoCollection<Column> Columns
        {
            get
            {
                return Collect<Column>(
                    "SELECT c.column_id AS id, c.name, TYPE_NAME(c.user_type_id) AS type_name, c.max_length, c.precision, c.scale, c.is_nullable, c.is_identity, c.is_computed, c.default_object_id " +
                    "FROM sys.columns c WHERE c.object_id = @parent ORDER BY c.column_id");
            }
        }

        public SmoCollection<Index> Indexes
        {
            get
            {
                return Collect<Index>(
                    "SELECT i.index_id AS id, i.name, i.type_desc, i.is_unique, i.is_primary_key, i.is_unique_constraint FROM sys.indexes i WHERE i.object_id = @parent AND i.name IS NOT NULL");
            }
        }

        public SmoCollection<Trigger> Triggers
        {
            get
            {
                return Collect<Trigger>(
                    "SELECT t.object_id AS id, t.name, t.is_ms_shipped AS is_system, ISNULL(OBJECTPROPERTY(t.object_id, 'IsEncrypted'), 0) AS is_encrypted FROM sys.triggers t WHERE t.parent_id = @parent");
            }
        }

        internal override IEnumerable<SqlSmoObject> PropertyOwners()
        {
            return new SqlSmoObject[] { this }.Concat(Columns.Cast<SqlSmoObject>());
        }
    }

    /// <summary>
    /// The objects of one kind under a parent, read from the catalog when first asked for.
    /// </summary>
    public class SmoCollection<T> : IEnumerable<T> where T : NamedSmoObject, new()
    {
        private readonly List<T> items;

        internal SmoCollection(SqlSmoObject parent, DataTable rows)
        {
            items = rows.Rows.Cast<DataRow>().Select(row => new T { ParentObject = parent, Row = row }).ToList();
        }

        public int Count
        {
            get { return items.Count; }
        }

        public T this[int index]
        {
            get { return items[index]; }
        }

        public T this[string name]
        {
            get { return items.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        public T this[string name, string schema]
        {
            get { return Find(name, schema); }
        }

        public T ItemById(int id)
        {
            return items.FirstOrDefault(item => item.ID == id);
        }

        public bool Contains(string name)
        {
            return this[name] != null;
        }

        internal T Find(string name, string schema)
        {
            return items.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)
                && (schema == null || !(item is ScriptSchemaObjectBase) || string.Equals(((ScriptSchemaObjectBase)(object)item).Schema, schema, StringComparison.OrdinalIgnoreCase)));
        }

        public IEnumerator<T> GetEnumerator()
        {
            return items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return items.GetEnumerator();
        }
    }

    public class ExtendedProperty : NamedSmoObject
    {
        private object value;
        internal bool IsNew;
        internal bool IsChanged;

        public ExtendedProperty()
        {
        }

        public ExtendedProperty(SqlSmoObject parent, string name, object propertyValue)
        {
            ParentObject = parent;
            DataTable table = new DataTable();
            table.Columns.Add("name");
            Row = table.Rows.Add(name);
            value = propertyValue;
            IsNew = true;
        }

        public object Value
        {
            get { return value; }
            set
            {
                this.value = value;
                IsChanged = true;
            }
        }

        internal void Load(object storedValue)
        {
            value = storedValue;
        }

        internal string AddStatement()
        {
            return ServerConnection.Render(Statement("sys.sp_addextendedproperty"), Arguments());
        }

        internal string Statement(string procedure)
        {
            StringBuilder call = new StringBuilder("EXEC " + procedure + " @name = @name, @value = @value");
            string[] levels = ParentObject.Levels;
            for (int level = 0; level < levels.Length / 2; level++)
            {
                call.AppendFormat(", @level{0}type = @level{0}type, @level{0}name = @level{0}name", level);
            }
            return call.ToString();
        }

        internal object[] Arguments()
        {
            List<object> arguments = new List<object> { "@name", Name, "@value", value == null ? null : value.ToString() };
            string[] levels = ParentObject.Levels;
            for (int level = 0; level < levels.Length / 2; level++)
            {
                arguments.AddRange(new object[] { "@level" + level + "type", levels[level * 2], "@level" + level + "name", levels[level * 2 + 1] });
            }
            return arguments.ToArray();
        }
    }

    /// <summary>
    /// The extended properties of an object, read through fn_listextendedproperty with the
    /// object's levels; new and changed ones are written by the object's Alter.
    /// </summary>
    public class ExtendedPropertyCollection : IEnumerable
    {
        private readonly SqlSmoObject owner;
        private List<ExtendedProperty> properties;

        internal ExtendedPropertyCollection(SqlSmoObject owner)
        {
            this.owner = owner;
        }

        private List<ExtendedProperty> Properties
        {
            get
            {
                if (properties == null)
                {
                    properties = Read();
                }
                return properties;
            }
        }

        public int Count
        {
            get { return Properties.Count; }
        }

        public ExtendedProperty this[string name]
        {
            get { return Properties.FirstOrDefault(property => string.Equals(property.Name, name, StringComparison.OrdinalIgnoreCase)); }
        }

        public void Add(ExtendedProperty property)
        {
            Properties.Add(property);
        }

        public IEnumerator GetEnumerator()
        {
            return Properties.GetEnumerator();
        }

        private List<ExtendedProperty> Read()
        {
            string[] levels = owner.Levels;
            List<object> arguments = new List<object>();
            string[] placeholders = new string[6];
            for (int i = 0; i < 6; i++)
            {
                placeholders[i] = i < levels.Length ? "@p" + i : "NULL";
                if (i < levels.Length)
                {
                    arguments.Add("@p" + i);
                    arguments.Add(levels[i]);
                }
            }
            DataTable rows = owner.Connection.ExecuteWithResults(owner.OwnerDatabase.Name,
                "SELECT name, value FROM fn_listextendedproperty(NULL, " + string.Join(", ", placeholders) + ")", arguments.ToArray());
            return rows.Rows.Cast<DataRow>().Select(row =>
            {
                ExtendedProperty property = new ExtendedProperty { ParentObject = owner, Row = row };
                property.Load(row.IsNull("value") ? null : row["value"]);
                return property;
            }).ToList();
        }

        internal void Write()
        {
            if (properties == null)
            {
                return;
            }
            foreach (ExtendedProperty property in properties.Where(p => p.IsNew || p.IsChanged))
            {
                string procedure = property.IsNew ? "sys.sp_addextendedproperty" : "sys.sp_updateextendedproperty";
                owner.Connection.ExecuteNonQuery(owner.OwnerDatabase.Name, property.Statement(procedure), property.Arguments());
                property.IsNew = false;
                property.IsChanged = false;
            }
        }
    }
}
