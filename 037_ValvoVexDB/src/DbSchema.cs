#region "Imports"
using System;
using System.Collections.Generic;

using System.IO;
using System.Xml;
using System.Xml.Schema;

using System.Linq; //used for Any
#endregion

namespace ValvoVex.DB
{
    /// <summary>
    /// A collection of database elements which make up the entire 'schema' of a database to be managed by this library
    /// </summary>
    public class DbSchema
    {
        #region XML Format
        /// <summary>
        /// The xml namespace for the schema description format
        /// </summary>
        public const string XMLSCHEMA = "http://xmlns.priveren.com/ValvoVexDatabaseSchema.xsd";
        #endregion

        #region Options
        /// <summary>
        /// Collection of options
        /// </summary>
        public readonly Dictionary<string, string> Options = new Dictionary<string, string>(); //a string to string map
        #region Access Functions
        /// <summary>
        /// Retrieves an option value
        /// </summary>
        /// <param name="name">Option key to find</param>
        /// <returns>The option value, or an empty string if not found</returns>
        public string GetOption(string name)
        {
            // A missing key yields an empty string rather than null, so callers can chain string
            // calls without a null check.
            if (Options.ContainsKey(name))
                return Options[name];
            return String.Empty;
        }

        /// <summary>
        /// True if the option value is equal to the comparison string (case-insensitive)
        /// </summary>
        /// <param name="name">Option key to seek</param>
        /// <param name="value">Case-insensitive value to compare</param>
        /// <returns></returns>
        public bool HasOptionEqualTo(string name, string value)
        {
            // Both sides are lowered, so "True" matches "true"; an absent option compares as an
            // empty string, so asking for an empty value returns true when the option is missing.
            return (GetOption(name).ToLower().Equals(value.ToLower()));
        }
        #endregion
        #endregion

        #region Schema Items
        /// <summary>
        /// Name of this schema
        /// </summary>
        public string Name = String.Empty;

        /// <summary>
        /// Version number of this schema
        /// </summary>
        public int Version = 1;

        /// <summary>
        /// Character set of this schema
        /// </summary>
        public string Charset = String.Empty;

        /// <summary>
        /// The collection of tables that make up the schema
        /// </summary>
        public readonly DbTableCollection Tables = new DbTableCollection();

        /// <summary>
        /// The schema version table within the schema
        /// </summary>
        public readonly DbSchemaTable SchemaVersionTable = new DbSchemaTable();

        /// <summary>
        /// The collection of scripts that will make up the bulk of the schema
        /// </summary>
        public readonly List<DbScript> Scripts = new List<DbScript>();
        #endregion

        #region Public Access Functions
        /// <summary>
        /// Save the schema to an XML file
        /// </summary>
        /// <param name="file">the file location to save to</param>
        public virtual void SaveToXMLFile(string file)
        {
            //validation of resulting xml
            XmlSchemaSet sc = new XmlSchemaSet();
            // The XSD is read from an embedded resource string, so saving and loading validate
            // against the same format without any file on disk.
            System.Xml.XmlTextReader sr = new System.Xml.XmlTextReader(new System.IO.StringReader(ValvoVex.DB.Properties.Resources.ValvoVexDatabaseSchema));
            // A null target namespace lets the set take the namespace declared inside the XSD
            // itself.
            sc.Add((string)null, sr);

            // Schemas must be attached before Validate is called at the end; the elements are
            // built in no namespace here and checked only at that step.
            XmlDocument xdoc = new XmlDocument();
            xdoc.Schemas = sc;

            //create root
            XmlElement rootele = xdoc.CreateElement("schema");
            xdoc.AppendChild(rootele);
            // The namespace is written as a plain attribute, so the elements created above remain
            // in the empty namespace in memory while the saved file declares the schema namespace.
            rootele.SetAttribute("xmlns", DbSchema.XMLSCHEMA);
            rootele.SetAttribute("name", this.Name);
            rootele.SetAttribute("version", Convert.ToString(this.Version));
            // Charset is optional in the format and is written only when set.
            if (!String.IsNullOrEmpty(this.Charset))
                rootele.SetAttribute("charset", this.Charset);

            //create options element and populate
            XmlElement optionsele = xdoc.CreateElement("options");
            // Options are written in dictionary enumeration order, which is not guaranteed to
            // match insertion order.
            foreach (string key in this.Options.Keys)
            {
                XmlElement opt = xdoc.CreateElement("option");
                opt.SetAttribute("name", key);
                opt.InnerText = this.Options[key];
                optionsele.AppendChild(opt);
            }
            // An empty options element is left out rather than written with no children.
            if (optionsele.ChildNodes.Count > 0)
                rootele.AppendChild(optionsele);

            //create tables
            foreach (DbSchema.DbTable table in this.Tables)
            {
                // The schema version table is always added on load, so it is skipped here to keep
                // it out of the file; saving it would make the next load throw on the duplicate
                // table name. The check is case-sensitive, unlike the collection lookup.
                if (!table.TableName.Equals(DbSchemaTable.SchemaTableName))
                {
                    //table element
                    XmlElement tableele = xdoc.CreateElement("table");
                    tableele.SetAttribute("name", table.TableName);
                    if (table.AllowDrop)
                        tableele.SetAttribute("allowdrop", "true");

                    //column elements
                    foreach (DbTableColumn col in table.Columns)
                    {
                        XmlElement colele = xdoc.CreateElement("column");
                        colele.SetAttribute("name", col.Name);
                        // The type is written lowercase, and loading parses it case-insensitively,
                        // so the value round-trips.
                        colele.SetAttribute("type", ColumnTypeEnumToTypeString(col.ColumnType));
                        // VARCHAR and NVARCHAR write charlen, since column equality compares
                        // CharLen for both types.
                        if (col.ColumnType == DbTableColumnType.VARCHAR || col.ColumnType == DbTableColumnType.NVARCHAR)
                            colele.SetAttribute("charlen", col.CharLen.ToString());
                        colele.SetAttribute("allownull", col.AllowNull ? "true" : "false");
                        // A null default means no default and the attribute is left out; loading
                        // reads the value "NULL" back as null.
                        if (col.DefaultValue != null)
                            colele.SetAttribute("default", col.DefaultValue);
                        if (col.AutoIncrement)
                            colele.SetAttribute("autoincrement", "true");
                        tableele.AppendChild(colele);
                    }

                    //index elements
                    foreach (DbTableIndex ind in table.Indexes)
                    {
                        XmlElement indele = xdoc.CreateElement("index");
                        indele.SetAttribute("name", ind.Name);
                        // Primary already implies unique, so only one of the two flags is written.
                        if (ind.IsPrimary)
                            indele.SetAttribute("primary", "true");
                        else if (ind.IsUnique)
                            indele.SetAttribute("unique", "true");

                        //columns
                        foreach (DbTableIndexColumn col in ind.Columns)
                        {
                            XmlElement colele = xdoc.CreateElement("column");
                            colele.SetAttribute("name", col.ColumnName);
                            // A subpart of zero or less means the whole column is indexed, and the
                            // attribute is left out.
                            if (col.SubPart > 0)
                                colele.SetAttribute("subpart", col.SubPart.ToString());
                            if (col.IsIncluded)
                                colele.SetAttribute("include", "true");
                            indele.AppendChild(colele);
                        }
                        tableele.AppendChild(indele);

                    }
                    rootele.AppendChild(tableele);
                }   //if (!table.TableName.Equals(SchemaTableName)) 
            }   //foreach (DbSchema.DbTable table in this.Tables)

            //create scripts
            this.Scripts.ForEach(s => rootele.AppendChild(s.ToXmlElement(xdoc)));

            //validate and save
            try { xdoc.Validate(null); }
            catch (Exception ex) { throw new ApplicationException("Invalid format: " + ex.Message); }
            // The file is written only after validation passes, so an invalid layout never
            // overwrites an existing file.
            xdoc.Save(file);
        }

        /// <summary>
        /// Load a new schema from an XML file
        /// </summary>
        /// <param name="file">the file location to load from</param>
        /// <returns>new DbSchema object</returns>
        public static DbSchema LoadFromXMLFile(string file)
        {
            // The schema version table goes in first so a file table with the same name fails as a
            // duplicate instead of replacing it.
            DbSchema schema = new DbSchema();
            schema.Tables.Add(schema.SchemaVersionTable); //always add the schema version table to the collection

            //load and validate document against schema
            XmlSchemaSet sc = new XmlSchemaSet();
            System.Xml.XmlTextReader sr = new System.Xml.XmlTextReader(new System.IO.StringReader(ValvoVex.DB.Properties.Resources.ValvoVexDatabaseSchema));
            sc.Add((string)null, sr);

            XmlDocument xdoc = new XmlDocument();
            XmlElement rootele;
            try
            {
                // A load or validation failure is rethrown as ApplicationException with the
                // original message, so callers catch one exception type.
                xdoc.Load(file);
                xdoc.Schemas = sc;
                xdoc.Validate(null);
                rootele = xdoc.DocumentElement;
                if (rootele == null) throw new Exception("No root element found");
            }
            catch (Exception ex) 
            { 
                throw new ApplicationException("Invalid format: " + ex.Message); 
            }

            //create namespace manager
            System.Xml.XmlNamespaceManager ns = new XmlNamespaceManager(xdoc.NameTable);
            // XPath needs a prefix bound to the format namespace; without it, unprefixed queries
            // would match nothing in the namespaced file.
            ns.AddNamespace("mdbs", XMLSCHEMA);

            //schema parameters - required to be there by schema, so no hassle checking
            schema.Name = rootele.Attributes["name"].Value;
            if (rootele.Attributes["charset"] != null)
                schema.Charset     = rootele.Attributes["charset"].Value;
            // A missing version is rejected even if validation let it through, because Version
            // must be an integer.
            if (rootele.Attributes["version"] != null)
            {
                try { schema.Version = int.Parse(rootele.Attributes["version"].Value); }
                catch (Exception ex) { throw new ApplicationException("Invalid version string: " + ex.Message); }
            }
            else
                throw new ApplicationException("Schema version is required as an integer");

            //load options
            XmlNode optionsele = rootele.SelectSingleNode("mdbs:options", ns);
            // A repeated option name throws from Dictionary.Add.
            if (optionsele != null)
                foreach (XmlNode optele in optionsele.SelectNodes("mdbs:option", ns))
                    schema.Options.Add(optele.Attributes["name"].Value, optele.InnerText);

            //load tables
            foreach (XmlNode tablenode in rootele.SelectNodes("mdbs:table", ns))
            {
                DbTable table       = new DbTable(tablenode.Attributes["name"].Value);
                // Optional attributes such as allowdrop, charlen, default, autoincrement, unique,
                // primary, include and subpart are read without a null check, so these reads
                // depend on the XSD supplying default values during validation.
                table.AllowDrop     = Str2Bool(tablenode.Attributes["allowdrop"].Value);

                //load columns
                foreach (XmlNode colele in tablenode.SelectNodes("mdbs:column", ns))
                {
                    DbTableColumn col   = new DbTableColumn(colele.Attributes["name"].Value);
                    col.ColumnType      = ColumnTypeStringToTypeEnum(colele.Attributes["type"].Value);
                    col.CharLen         = Int32.Parse(colele.Attributes["charlen"].Value);
                    col.AllowNull       = Str2Bool(colele.Attributes["allownull"].Value);
                    // The literal "NULL" marks an absent default; any other text, including an
                    // empty string, is kept as is.
                    col.DefaultValue    = colele.Attributes["default"].Value == "NULL" ? null : colele.Attributes["default"].Value;
                    col.AutoIncrement   = Str2Bool(colele.Attributes["autoincrement"].Value);
                    table.Columns.Add(col);
                }

                //load indexes
                foreach (XmlNode indexele in tablenode.SelectNodes("mdbs:index", ns))
                {
                    DbTableIndex index  = new DbTableIndex(indexele.Attributes["name"].Value);
                    // Unique is set before primary, because setting IsPrimary to true forces
                    // IsUnique to true; the reverse order would let a false unique clear it.
                    index.IsUnique      = Str2Bool(indexele.Attributes["unique"].Value);
                    index.IsPrimary     = Str2Bool(indexele.Attributes["primary"].Value);

                    //load columns
                    foreach (XmlNode colele in indexele.SelectNodes("mdbs:column", ns))
                    {
                        // This uses Boolean.Parse, which accepts only true or false, unlike
                        // Str2Bool, which also accepts "1".
                        bool IsIncludeColumn = Boolean.Parse(colele.Attributes["include"].Value);
                        // A positive subpart keeps a prefix length; zero adds a full-column part.
                        if (int.Parse(colele.Attributes["subpart"].Value) > 0)
                            index.Columns.Add(colele.Attributes["name"].Value, int.Parse(colele.Attributes["subpart"].Value), IsIncludeColumn);
                        else
                            index.Columns.Add(colele.Attributes["name"].Value, IsIncludeColumn);
                    }
                    table.Indexes.Add(index);
                }

                //done parsing table definition, add to schema
                schema.Tables.Add(table);
            }

            //load scripts
            foreach(XmlNode scriptnode in rootele.SelectNodes("mdbs:script", ns))
                schema.Scripts.Add(new DbScript(scriptnode));

            //return schema
            return schema;
        }
        #endregion

        #region Static Functions
        /// <summary>
        /// Parsing ignores case, so "varchar" and "VARCHAR" both map to VARCHAR; an unknown name
        /// becomes ApplicationException.
        /// </summary>
        private static DbTableColumnType ColumnTypeStringToTypeEnum(string type)
        {
            try { return (DbTableColumnType)Enum.Parse(typeof(DbTableColumnType), type, true); }
            catch { throw new ApplicationException("Invalid column type '" + type + "'"); }
        }
        /// <summary>
        /// The lowercase enum name is the type string written to XML.
        /// </summary>
        private static string ColumnTypeEnumToTypeString(DbTableColumnType type)
        {
            return Enum.GetName(typeof(DbTableColumnType), type).ToLower();
        }
        /// <summary>
        /// Only "1" or "true" in any case count as true; "0", "yes" and the empty string give
        /// false. A null argument throws.
        /// </summary>
        private static bool Str2Bool(string str)
        {
            if (str == "1" || str.ToLower() == Boolean.TrueString.ToLower())
                return true;
            return false;
        }
        #endregion

        #region Scripts
        /// <summary>
        /// Defines a script within the schema that can be executed for database creation or for matching changes to the schema
        /// </summary>
        /// <remarks>Scripts are executed in the order they are added</remarks>
        public class DbScript
        {
            /// <summary>
            /// The friendly name of the script
            /// </summary>
            public string Name = String.Empty;

            /// <summary>
            /// The fileref collection for the separate engines so this schema can have multiple files to seek based on the engine
            /// </summary>
            protected Dictionary<DatabaseType,string> filerefs = new Dictionary<DatabaseType,string>();

            /// <summary>
            /// Create a new script for the DBSchema
            /// </summary>
            public DbScript()
            {   }

            /// <summary>
            /// Parses a script loaded from an XML file's schema
            /// </summary>
            /// <param name="scriptele">The script element to parse</param>
            internal DbScript(XmlNode scriptele)
            {
                // A null node yields an unnamed script with no filerefs rather than an exception.
                if (scriptele == null)
                    return;

                //create namespace manager
                System.Xml.XmlNamespaceManager ns = new XmlNamespaceManager(new NameTable());
                ns.AddNamespace("x", XMLSCHEMA);

                //required parameter, so no check needed
                this.Name = scriptele.Attributes["name"].Value;

                //fill in fileref collection
                foreach (XmlNode fileref in scriptele.SelectNodes("x:fileref", ns))
                {
                    DatabaseType type;
                    // Engine names are matched to DatabaseType ignoring case; unknown engines are
                    // skipped so files can list engines this build does not know.
                    if (Enum.TryParse(fileref.Attributes["engine"].Value, true, out type))
                    {
                        // Each engine may have one fileref, and GetScriptContent relies on this.
                        if (filerefs.ContainsKey(type))
                            throw new ApplicationException("Multiple fileref elements with the same engine type are not allowed");
                        filerefs.Add(type, fileref.InnerText);
                    }
                    else
                    {
                        //ignore unknown engine references
                    }
                }
            }

            /// <summary>
            /// Add a file reference for a specific database engine to this schema definition
            /// </summary>
            /// <param name="enginetype">The database engine type we are adding for</param>
            /// <param name="fileref">The reference, typically a file name or relative path with filename</param>
            public void AddFileRef(DatabaseType enginetype, string fileref)
            {
                // Dictionary.Add throws when the engine already has a fileref.
                filerefs.Add(enginetype, fileref);
            }

            /// <summary>
            /// Check for existence of looking for a file reference for the specified engine type
            /// </summary>
            /// <param name="enginetype"></param>
            /// <returns>True if a file reference is defined for this type of script</returns>
            public bool ExistsForEngine(DatabaseType enginetype)
            {
                return filerefs.ContainsKey(enginetype);
            }

            /// <summary>
            /// Attempts to open and read the contents of a script file for the current schema
            /// </summary>
            /// <returns>the string contents of the file, or string.Empty if not found</returns>
            public virtual string GetScriptContent(DatabaseType enginetype)
            {
                string retval;
                if(ExistsForEngine(enginetype))
                {
                    //attempt to read from file ref
                    string fileref = filerefs[enginetype];

                    // An engine listed with an empty path gives empty content instead of trying to
                    // open a file.
                    if (String.IsNullOrEmpty(fileref))
                        return string.Empty;

                    // A relative path is resolved against the process working directory; a missing
                    // file throws instead of returning empty.
                    using (StreamReader stream = File.OpenText(fileref))
                    {
                        retval = stream.ReadToEnd();
                    }
                }
                else
                {
                    retval = String.Empty;
                }
                return retval;
            }

            /// <summary>
            /// Parses the current script into an XML element, to be part of a containing document
            /// </summary>
            /// <param name="contextdoc">The XML Document to generate a new element for</param>
            /// <returns>An XmlElement for this script that can be appended to the schema XML document being created</returns>
            public System.Xml.XmlElement ToXmlElement(XmlDocument contextdoc)
            {
                XmlElement retval = contextdoc.CreateElement("script");
                retval.SetAttribute("name", Name);

                foreach (DatabaseType key in filerefs.Keys)
                {
                    System.Xml.XmlElement fileref = contextdoc.CreateElement("fileref");
                    // The engine name is written lowercase, and loading parses it
                    // case-insensitively.
                    fileref.SetAttribute("engine", key.ToString().ToLower());
                    fileref.InnerText = filerefs[key];
                    retval.AppendChild(fileref);
                }

                return retval;
            }
        }
        #endregion

        #region Tables
        /// <summary>
        /// Definition of a Schema 'Version' table, which defines special-purpose columns within a table
        /// </summary>
        public class DbSchemaTable: DbTable
        {
            /// <summary>
            /// Constructor for the DbSchemaTable
            /// </summary>
            public DbSchemaTable()
                : base(SchemaTableName)
            {
                // The version column is non-null and defaults to "1", matching the starting value
                // of DbSchema.Version.
                DbTableColumn column = new DbTableColumn(VersionColumnName);
                column.ColumnType = DbTableColumnType.INT;
                column.AllowNull = false;
                column.DefaultValue = "1";
                Columns.Add(column);

                // The last update column may be null, for a row that has no recorded update time.
                DbTableColumn column2 = new DbTableColumn(LastUpdateColumnName);
                column2.ColumnType = DbTableColumnType.DATETIME;
                column2.AllowNull = true;
                Columns.Add(column2);
            }

            /// <summary>
            /// Standard name for any Schema Version table (Value is 'schema_version')
            /// </summary>
            public static string SchemaTableName = "schema_version";

            /// <summary>
            /// The column defined for storing the current schema version (Value is 'SchemaVersion')
            /// </summary>
            public static string VersionColumnName = "SchemaVersion";

            /// <summary>
            /// The column for storing the last update time (Value is 'LastSchemaUpdate')
            /// </summary>
            public static string LastUpdateColumnName = "LastSchemaUpdate";
        }

        /// <summary>
        /// Defines a general Schema Table
        /// </summary>
        /// <remarks>Elements can be added to the object after instantiation to define the table</remarks>
        public class DbTable
        {
            /// <summary>
            /// The Columns collection, public for element addition
            /// </summary>
            public readonly DbTableColumnCollection Columns = new DbTableColumnCollection();
            
            /// <summary>
            /// The Indexes collection, public for element addition
            /// </summary>
            public readonly DbTableIndexCollection Indexes = new DbTableIndexCollection();

            /// <summary>
            /// Creates a new table definition.
            /// </summary>
            /// <param name="TableName">Name of the table</param>
            public DbTable(string TableName)
            {
                this.TableName = TableName;
            }

            /// <summary>
            /// The name of the table
            /// </summary>
            public string TableName;

            /// <summary>
            /// Whether or not drop commands against this table are allowed
            /// </summary>
            public bool AllowDrop;

            /// <summary>
            /// Replaces the current table object with one cloned from the specified source
            /// </summary>
            /// <param name="table">The source table to clone from</param>
            public void PopulateFromTable(DbTable table)
            {
                // Collections are refilled with the same column and index objects, so later edits
                // to those objects affect both tables.
                this.TableName = table.TableName;
                this.AllowDrop = table.AllowDrop;
                this.Columns.Clear();
                foreach (DbTableColumn col in table.Columns)
                    this.Columns.Add(col);
                this.Indexes.Clear();
                foreach (DbTableIndex ind in table.Indexes)
                    this.Indexes.Add(ind);
            }

            /// <summary>
            /// Compares this table with a new table definition to determine how many changes exist
            /// </summary>
            /// <param name="newTable">The table to compare against (targetted table)</param>
            /// <returns>A count value, larger numbers mean there were more changes between this and the specified table</returns>
            public int GetChangeCount(DbTable newTable)
            {
                // Only the same table can be compared; names are compared case-sensitively here,
                // while the collections match names ignoring case.
                if (this.TableName != newTable.TableName)
                    throw new ArgumentException("Cannot compare different tables; table names must match.");

                int retval = 0;
                int indexretval = 0;
                // Each changed or removed column counts one, and each added column counts one
                // below. For example, one altered column, one dropped column and two added columns
                // give 4.
                foreach (DbTableColumn col in this.Columns)
                {
                    DbTableColumn newcol = newTable.Columns.GetColumnByName(col.Name);
                    if (newcol != null)
                    {
                        if (!col.Equals(newcol))
                            retval++;
                    }
                    else
                        retval++;
                }
                foreach (DbTableColumn newcol in newTable.Columns)
                {
                    DbTableColumn col = this.Columns.GetColumnByName(newcol.Name);
                    if (col == null)
                        retval++;
                }

                foreach (DbTableIndex ind in this.Indexes)
                {
                    DbTableIndex newind = newTable.Indexes.GetIndexByName(ind.Name);
                    if (newind != null)
                    {
                        // Indexes are compared ignoring subpart, so a change in prefix length
                        // alone does not add to the count.
                        if (!ind.Equals(newind,true))
                            indexretval++;
                    }
                    else
                        indexretval++;
                }
                foreach (DbTableIndex newind in newTable.Indexes)
                {
                    DbTableIndex ind = this.Indexes.GetIndexByName(newind.Name);
                    if (ind == null)
                        indexretval++;
                }
                return retval + indexretval;
            }
        }
        #endregion

        #region Collections
        /// <summary>
        /// Collection of schema tables
        /// </summary>
        public class DbTableCollection : IEnumerable<DbTable>
        {
            private readonly List<DbTable> m_list = new List<DbTable>();

            /// <summary>
            /// Add a table element to the collection
            /// </summary>
            /// <param name="table">The table element</param>
            public void Add(DbTable table)
            {
                // Table names must be unique ignoring case, so adding "Users" after "users"
                // throws.
                if (this.Contains(table.TableName))
                    throw new ArgumentException("A table with the name '" + table.TableName + "' already exists in the collection.");
                this.m_list.Add(table);
            }

            /// <summary>
            /// Add a table element to the collection by name
            /// </summary>
            /// <param name="tableName">The name of the table</param>
            /// <remarks>Accepts table name string as argument</remarks>
            public void Add(string tableName)
            {
                this.Add(new DbTable(tableName));
            }

            /// <summary>
            /// Clear all tables
            /// </summary>
            public void Clear()
            {
                this.m_list.Clear();
            }

            /// <summary>
            /// Gets the number of tables in the table collection
            /// </summary>
            public int Count { get { return this.m_list.Count; } }

            /// <summary>
            /// Determines if a table exists in the collection
            /// </summary>
            /// <param name="tableName">The name of the table to find</param>
            /// <returns>True if the table is in the collection</returns>
            public bool Contains(string tableName)
            {
                return this.GetTableByName(tableName) != null;
            }

            /// <summary>
            /// Searches the collection for a table with a name matching the one specified
            /// </summary>
            /// <param name="tableName">The table name to search for</param>
            /// <returns>A DbTable object, or null if not found</returns>
            public DbTable GetTableByName(string tableName)
            {
                // The lookup lowercases both names; a null name throws.
                return this.m_list.Find(delegate(DbTable t) { return t.TableName.ToLower().Equals(tableName.ToLower()); });
            }

            /// <summary>
            /// Remove the specified table from the collection
            /// </summary>
            /// <param name="table">The table to remove</param>
            public void Remove(DbTable table)
            {
                // Removal is by reference, and removing a table that is not in the list does
                // nothing.
                if (this.m_list.Contains(table))
                    this.m_list.Remove(table);
            }

            /// <summary>
            /// Returns an enumerator for this collection
            /// </summary>
            /// <returns>IEnumerator</returns>
            public IEnumerator<DbTable> GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
        }

        /// <summary>
        /// An abstract class defining an element in a schema table
        /// </summary>
        /// <remarks>Table Columns and Indexes inherit from this class</remarks>
        public abstract class DbTableElement
        {
            /// <summary>
            /// The name of the table element
            /// </summary>
            public string Name = String.Empty;

            /// <summary>
            /// Constructor, used by derived classes
            /// </summary>
            protected DbTableElement()
            {   }
        }

        /// <summary>
        /// The Column element for a schema table
        /// </summary>
        public class DbTableColumn : DbTableElement
        {
            /// <summary>
            /// Constructor for a column element
            /// </summary>
            /// <param name="Name">The name of the column</param>
            public DbTableColumn(string Name)
            {
                this.Name = Name;
            }

            /// <summary>
            /// The type of the column
            /// </summary>
            public  DbTableColumnType ColumnType;

            /// <summary>
            /// (var)char length, if applicable for column type
            /// </summary>
            public int CharLen;

            /// <summary>
            /// Flag to specify whether or not this column can be null
            /// </summary>
            public bool AllowNull = true;

            /// <summary>
            /// The default value for the column
            /// </summary>
            public string DefaultValue;

            /// <summary>
            /// Flag to specify whether or not the column is an auto increment column
            /// </summary>
            public bool AutoIncrement = false;

            /// <summary>
            /// This function determines whether or not all the members that make up a column are equal to the comparison object
            /// </summary>
            /// <param name="obj">The object to compare this column against</param>
            /// <returns>True if the objects are equal, otherwise false</returns>
            public override bool Equals(object obj)
            {
                // Only the exact same runtime type can be equal, so a subclass never equals its
                // base.
                if (obj == null || this.GetType() != obj.GetType())
                    return false;

                DbTableColumn col = (DbTableColumn)obj;
                // Names are matched ignoring case, but defaults are compared by exact string.
                bool retval = this.Name.ToLower() == col.Name.ToLower() && this.ColumnType == col.ColumnType &&
                              this.AllowNull == col.AllowNull && this.DefaultValue == col.DefaultValue &&
                              this.AutoIncrement == col.AutoIncrement;
                // CharLen only matters for VARCHAR and NVARCHAR; for other types a different
                // length is still equal.
                if (retval)
                    if( this.ColumnType == DbTableColumnType.VARCHAR || this.ColumnType == DbTableColumnType.NVARCHAR)
                        retval = this.CharLen == col.CharLen;
                return retval;
            }
            /// <summary>
            /// Base hash code generation
            /// </summary>
            /// <returns></returns>
            public override int GetHashCode()
            {
                // The hash is based on reference while Equals compares values, so equal columns
                // can hash differently; do not use them as dictionary keys by value.
                return base.GetHashCode();
            }
        }

        /// <summary>
        /// A collection of columns in an table of a schema
        /// </summary>
        public class DbTableColumnCollection : IEnumerable<DbTableColumn>
        {
            private readonly List<DbTableColumn> m_list = new List<DbTableColumn>();
           
            /// <summary>
            /// Add a column element to the collection
            /// </summary>
            /// <param name="column">The column element</param>
            public void Add(DbTableColumn column)
            {
                // Column names must be unique ignoring case.
                if(this.Contains(column.Name))
                    throw new ArgumentException("A column with the name '" + column.Name + "' already exists in the collection.");
                this.m_list.Add(column);
            }

            /// <summary>
            /// Add a column element to the collection by name
            /// </summary>
            /// <param name="columnName">The name of the column</param>
            /// <remarks>Accepts column name string as argument</remarks>
            public void Add(string columnName)
            {
                this.Add(new DbTableColumn(columnName));
            }

            /// <summary>
            /// Clear all columns
            /// </summary>
            public void Clear()
            {
                this.m_list.Clear();
            }

            /// <summary>
            /// Gets the number of columns
            /// </summary>
            public int Count { get { return this.m_list.Count; } }

            /// <summary>
            /// Determines if a column exists in the collection
            /// </summary>
            /// <param name="ColumnName">The name of the column to find</param>
            /// <returns>True if the column is in the collection</returns>
            public bool Contains(string ColumnName)
            {
                return this.GetColumnByName(ColumnName) != null;
            }

            /// <summary>
            /// Searches the collection for a column with a name matching the one specified
            /// </summary>
            /// <param name="ColumnName">The column name to search for</param>
            /// <returns>A DbTableColumn object, or null if not found</returns>
            public DbTableColumn GetColumnByName(string ColumnName)
            {
                return this.m_list.Find(delegate(DbTableColumn c) { return c.Name.ToLower().Equals(ColumnName.ToLower()); });
            }

            /// <summary>
            /// Remove the specified column from the collection
            /// </summary>
            /// <param name="column">The column element to remove</param>
            public void Remove(DbTableColumn column)
            {
                if (this.m_list.Contains(column))
                    this.m_list.Remove(column);
            }

            /// <summary>
            /// Returns an enumerator for the current collection
            /// </summary>
            /// <returns>IEnumerator</returns>
            public IEnumerator<DbTableColumn> GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            #region IEnumerable
            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            #endregion
        }

        /// <summary>
        /// A definition of a table index for a schema definition
        /// </summary>
        public class DbTableIndex : DbTableElement
        {
            private bool m_isprimary;

            /// <summary>
            /// Defines the index as a primary key. If set to true, it will force IsUnique to be set to true
            /// </summary>
            public bool IsPrimary 
            {
                get { return m_isprimary; }
                set
                {
                    m_isprimary = value;
                    // Setting this flag to false leaves IsUnique as it is; only true changes it.
                    if (m_isprimary)
                        this.IsUnique = true; //all primary keys are unique

                }
            }

            /// <summary>
            /// Flag for whether or not the index is a unique index
            /// </summary>
            public bool IsUnique;

            /// <summary>
            /// The collection of index parts that make up the index
            /// </summary>
            public readonly DbTableIndexColumnCollection Columns = new DbTableIndexColumnCollection();

            /// <summary>
            /// Create a new instance of the DbTableIndex class
            /// </summary>
            /// <param name="Name">The name of the index</param>
            /// <param name="IsUnique">Whether or not the index is a unique index</param>
            /// <param name="IsPrimary">Whether or not the index is a primary index</param>
            /// <param name="ColumnName">The name of the column to build the index on</param>
            public DbTableIndex(string Name, bool IsUnique, bool IsPrimary, string ColumnName)
            {
                this.Name = Name;
                // IsUnique is assigned before IsPrimary so a primary index always ends up unique.
                this.IsUnique = IsUnique;
                this.IsPrimary = IsPrimary;
                this.Columns.Add(ColumnName);
            }

            /// <summary>
            /// Create a new instance of the DbTableIndex class
            /// </summary>
            /// <param name="Name">The name of the index</param>
            /// <param name="IsUnique">Whether or not the index is a unique index</param>
            /// <param name="ColumnName">The name of the column to build the index on</param>
            public DbTableIndex(string Name, bool IsUnique, string ColumnName)
                : this(Name, IsUnique, false, ColumnName)
            {   }

            /// <summary>
            /// Create a new instance of the DbTableIndex class
            /// </summary>
            /// <param name="Name">The name of the index</param>
            /// <param name="ColumnName">The name of the column to build the index on</param>
            public DbTableIndex(string Name, string ColumnName)
                : this(Name, false, ColumnName)
            {   }

            /// <summary>
            /// Create a new instance of the DbTableIndex class with no columns
            /// </summary>
            /// <param name="Name">The name of the index</param>
            public DbTableIndex(string Name)
            {
                this.Name = Name;
            }

            /// <summary>
            /// This function determines whether or not all the members that make up a table index are equal to the comparison object
            /// </summary>
            /// <param name="index">The object to compare this index against</param>
            /// <param name="skipsubpart">If we do not want to compare the length of the columns, then set this to true</param>
            /// <returns>True if the objects are equal, otherwise false</returns>
            public bool Equals(DbTableIndex index, bool skipsubpart)
            {
                // Index names are compared case-sensitively here, while the collection finds them
                // ignoring case.
                bool retval = this.Name == index.Name && this.IsUnique == index.IsUnique &&
                              this.IsPrimary == index.IsPrimary && this.Columns.Count == index.Columns.Count;
                if (retval)
                {
                    // Columns are compared position by position, so the same columns in another
                    // order are not equal. IsIncluded is never compared.
                    for (int i = 0; i < this.Columns.Count; i++)
                    {
                        retval = retval && this.Columns[i].Equals(index.Columns[i],skipsubpart);
                    }
                }
                return retval;
            }
            /// <summary>
            /// The object comparison defaults to an exact comparison, and must match all subpart values
            /// </summary>
            /// <param name="obj">Object to compare this index against</param>
            /// <returns>True if the objects are equal, otherwise false</returns>
            public override bool Equals(object obj)
            {
                if (obj == null || this.GetType() != obj.GetType())
                    return false;

                DbTableIndex index = (DbTableIndex)obj;
                return this.Equals(index, false);
            }
            /// <summary>
            /// Base hash generation
            /// </summary>
            /// <returns></returns>
            public override int GetHashCode()
            {
                return base.GetHashCode();
            }
        }

        /// <summary>
        /// A collection of index elements that make up the set of indexes for a specific table in a schema
        /// </summary>
        public class DbTableIndexCollection : IEnumerable<DbTableIndex>
        {
            private readonly List<DbTableIndex> m_list = new List<DbTableIndex>();

            /// <summary>
            /// Add a index element to the collection
            /// </summary>
            /// <param name="index">The index element</param>
            public void Add(DbTableIndex index)
            {
                // Index names must be unique ignoring case.
                if (this.Contains(index.Name))
                    throw new ArgumentException("An index with the name '" + index.Name + "' already exists in the collection.");
                this.m_list.Add(index);
            }

            /// <summary>
            /// Add an index element to the collection by name, and uniqueness
            /// </summary>
            /// <param name="IndexName">The name of the index</param>
            /// <param name="IsUnique">Flag for determining if the index is unique</param>
            /// <param name="IsPrimary">Flag for determining if the index is a primary index</param>
            /// <param name="ColumnName">The name of the column to build the index on</param>
            public void Add(string IndexName, bool IsUnique, bool IsPrimary, string ColumnName)
            {
                this.Add(new DbTableIndex(IndexName, IsUnique, IsPrimary, ColumnName));
            }
            /// <summary>
            /// Add an index element to the collection by name, and uniqueness
            /// </summary>
            /// <param name="IndexName">The name of the index</param>
            /// <param name="IsUnique">Flag for determining if the index is unique</param>
            /// <param name="ColumnName">The name of the column to build the index on</param>
            public void Add(string IndexName, bool IsUnique, string ColumnName)
            {
                this.Add(new DbTableIndex(IndexName, IsUnique, ColumnName));
            }

            /// <summary>
            /// Add an index element to the collection by name, and uniqueness
            /// </summary>
            /// <param name="IndexName">The name of the index</param>
            /// <param name="ColumnName">The name of the column to build the index on</param>
            public void Add(string IndexName, string ColumnName)
            {
                this.Add(new DbTableIndex(IndexName, ColumnName));
            }
            /// <summary>
            /// Add an index element to the collection by name
            /// </summary>
            /// <param name="IndexName">The name of the index</param>
            public void Add(string IndexName)
            {
                this.Add(new DbTableIndex(IndexName));
            }

            /// <summary>
            /// Clear all indexes
            /// </summary>
            public void Clear()
            {
                this.m_list.Clear();
            }

            /// <summary>
            /// Gets the number of indexes
            /// </summary>
            public int Count { get { return this.m_list.Count; } }

            /// <summary>
            /// Determines if a index exists in the collection
            /// </summary>
            /// <param name="IndexName">The name of the index to find</param>
            /// <returns>True if the index is in the collection</returns>
            public bool Contains(string IndexName)
            {
                return (this.GetIndexByName(IndexName) != null);
            }

            /// <summary>
            /// Searches the collection for an index with a name matching the one specified
            /// </summary>
            /// <param name="IndexName">The index name to search for</param>
            /// <returns>A DbTableIndex object, or null if not found</returns>
            public DbTableIndex GetIndexByName(string IndexName)
            {
                return this.m_list.Find(delegate(DbTableIndex i) { return i.Name.ToLower().Equals(IndexName.ToLower()); });
            }

            /// <summary>
            /// Searches the collection for existance of the specified column in any of the indexes
            /// </summary>
            /// <param name="columnName">The column to find in any indexes</param>
            /// <returns>A list of DbTableIndex objects, empty list if not found</returns>
            public List<DbTableIndex> FindIndexesContainingColumn(string columnName) 
            {
                // This match is case-sensitive, unlike the name lookups in the collections.
                return m_list.FindAll(i => i.Columns.Any<DbTableIndexColumn>(ic => ic.ColumnName.Equals(columnName))); 
            }

            /// <summary>
            /// Remove the specified index from the collection
            /// </summary>
            /// <param name="index">The index element to remove</param>
            public void Remove(DbTableIndex index)
            {
                if(this.m_list.Contains(index))
                    this.m_list.Remove(index);
            }

            /// <summary>
            /// The method returns an enumerator for the current collection
            /// </summary>
            /// <returns>IEnumerator</returns>
            public IEnumerator<DbTableIndex> GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            #region IEnumerable
            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            #endregion
        }

        /// <summary>
        /// A definition of a table index part for a schema definition
        /// </summary>
        public class DbTableIndexColumn
        {
            /// <summary>
            /// Create a new instance of the DbTableIndexColumn class
            /// </summary>
            /// <param name="ColumnName">The name of the column</param>
            /// <param name="SubPart">The number of bytes used in the index for the column part</param>
            /// <param name="IsIncluded">Whether or not the column should be included. This may not be used by all databse engines.</param>
            public DbTableIndexColumn(string ColumnName, int SubPart, bool IsIncluded)
            {
                this.ColumnName = ColumnName;
                this.SubPart = SubPart;
                this.IsIncluded = IsIncluded;
            }
            /// <summary>
            /// Create a new instance of the DbTableIndexColumn class
            /// </summary>
            /// <param name="ColumnName">The name of the column</param>
            /// <param name="SubPart">The number of bytes used in the index for the column part</param>
            public DbTableIndexColumn(string ColumnName, int SubPart)
                : this(ColumnName, SubPart, false)
            { }
            /// <summary>
            /// Create a new instance of the DbTableIndexColumn class
            /// </summary>
            /// <param name="ColumnName">The name of the column</param>
            public DbTableIndexColumn(string ColumnName)
                : this(ColumnName, 0, false)
            { }
            /// <summary>
            /// Create a new instance of the DbTableIndexColumn class
            /// </summary>
            /// <param name="ColumnName">The name of the column</param>
            /// <param name="IsIncluded">Whether or not the column should be included. This may not be used by all databse engines.</param>
            public DbTableIndexColumn(string ColumnName, bool IsIncluded)
                : this(ColumnName, 0, IsIncluded)
            { }

            /// <summary>
            /// The column name for the index column 
            /// </summary>
            public string ColumnName;

            /// <summary>
            /// Length of the column used in the index, used by mysql, not supported by text indexes in other databases
            /// </summary>
            public int SubPart;

            /// <summary>
            /// This field tells the database engine to include the column into the index, but is not part of the sorting or uniqueness structure of the index
            /// </summary>
            public bool IsIncluded;

            /// <summary>
            /// Determines if this index has column equal to the comparison column
            /// </summary>
            /// <param name="indexpart">The column to compare</param>
            /// <param name="skipsubpart">If we do not want to compare the length of the columns, then set this to true</param>
            /// <returns>True if the column names and subpart lengths are the same, otherwise false</returns>
            public bool Equals(DbTableIndexColumn indexpart, bool skipsubpart)
            {
                // A column with no subpart stores zero, so with skipsubpart false, a prefix of 10
                // and a full column differ.
                return this.ColumnName == indexpart.ColumnName && (skipsubpart || this.SubPart == indexpart.SubPart);
            }
            /// <summary>
            /// The object comparison defaults to an exact comparison, and must match all subpart values
            /// </summary>
            /// <param name="obj">Object to compare this index column against</param>
            /// <returns>True if the objects are equal, otherwise false</returns>
            public override bool Equals(object obj)
            {
                if (obj == null || this.GetType() != obj.GetType())
                    return false;

                DbTableIndexColumn indexpart = (DbTableIndexColumn)obj;
                return this.Equals(indexpart, false);
            }
            /// <summary>
            /// Base hash generation
            /// </summary>
            /// <returns>Callls base class generation methods</returns>
            public override int GetHashCode()
            {
                return base.GetHashCode();
            }
        }

        /// <summary>
        /// A collection of index element parts that make up the set of indexes for a specific table in a schema
        /// </summary>
        public class DbTableIndexColumnCollection : IEnumerable<DbTableIndexColumn>
        {
            private readonly List<DbTableIndexColumn> m_list = new List<DbTableIndexColumn>();

            /// <summary>
            /// Add a index element to the collection
            /// </summary>
            /// <param name="column">The index element</param>
            public void Add(DbTableIndexColumn column)
            {
                // Duplicate column names are allowed here, and order is kept because index
                // equality compares by position.
                this.m_list.Add(column);
            }
            /// <summary>
            /// Add a index element to the collection by name and subpart length
            /// </summary>
            /// <param name="columnName">The name of the column</param>
            /// <param name="subPart">The number of bytes to use in the index for this column part</param>
            public void Add(string columnName, int subPart)
            {
                this.Add(new DbTableIndexColumn(columnName, subPart));
            }
            /// <summary>
            /// Add a index element to the collection by name
            /// </summary>
            /// <param name="columnName">The name of the column</param>
            public void Add(string columnName)
            {
                this.Add(new DbTableIndexColumn(columnName));
            }
            /// <summary>
            /// Add a index element to the collection by name and subpart length
            /// </summary>
            /// <param name="columnName">The name of the column</param>
            /// <param name="subPart">The number of bytes to use in the index for this column part</param> 
            /// <param name="isIncludedColumn">Whether or not the column should be included. This may not be used by all databse engines.</param>
            public void Add(string columnName, int subPart, bool isIncludedColumn)
            {
                this.Add(new DbTableIndexColumn(columnName, subPart, isIncludedColumn));
            }
            /// <summary>
            /// Add a index element to the collection by name
            /// </summary>
            /// <param name="columnName">The name of the column</param>
            /// <param name="isIncludedColumn">Whether or not the column should be included. This may not be used by all databse engines.</param>
            public void Add(string columnName, bool isIncludedColumn)
            {
                this.Add(new DbTableIndexColumn(columnName, isIncludedColumn));
            }

            /// <summary>
            /// Clear all index columns
            /// </summary>
            public void Clear()
            {
                this.m_list.Clear();
            }

            /// <summary>
            /// Gets the number of columns
            /// </summary>
            public int Count { get { return this.m_list.Count; } }

            /// <summary>
            /// Gets the column at the specified index
            /// </summary>
            /// <param name="index">The zero-based index in the collection</param>
            /// <returns>The index at the specified location in the collection</returns>
            public DbTableIndexColumn this[int index] { get { return this.m_list[index]; } }

            /// <summary>
            /// The method returns an enumerator for the current collection
            /// </summary>
            /// <returns>IEnumerator</returns>
            public IEnumerator<DbTableIndexColumn> GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            #region IEnumerable
            System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
                return m_list.GetEnumerator();
            }
            #endregion
        }
        #endregion

        #region Table Enums
        /// <summary>
        /// An enumeration of valid column types
        /// </summary>
        public enum DbTableColumnType : int
        {
            /// <summary>
            /// UNKNOWN is zero, so a new column has this type until one is set.
            /// </summary>
            UNKNOWN = 0,
            BIGINT,
            DATETIME,
            DOUBLE,
            INT,
            SMALLINT,
            TEXT,
            NTEXT,
            TINYINT,
            /// <summary>
            /// VARCHAR and NVARCHAR are the only types whose CharLen counts in column equality.
            /// </summary>
            VARCHAR,
            NVARCHAR,
        }
        #endregion
    }   //end of DbSchema class
}   //end of ValvoVex.DB namespace
