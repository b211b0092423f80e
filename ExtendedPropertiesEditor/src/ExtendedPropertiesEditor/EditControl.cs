/*
 * Edits one extended property, keyed by MY_SMO_NAME, on a single SQL Server object chosen by a URN
 * string. LoadDescription must run before a save: it resolves the URN through
 * ExtendedProperties.Server into smoObject, shows the runtime type name in labelType and copies
 * the stored value into tbProperty, and buttonSave_Click then reads both that field and that
 * label. The exact runtime type picks the path: most types use the object's ExtendedProperties
 * collection and Alter, while data files and filegroups are read with SQL queries and, like
 * service queues and user-defined types, written through stored procedures on the caller's
 * Connection. Failures caught in each branch are shown in a message box and logged through
 * ErrorLibrary.
 */
using System;
using System.Linq;
using System.Windows.Forms;

using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Sdk.Sfc;

namespace ExtendedPropertiesEditor
{
    public partial class EditControl : UserControl
    {
        /// <summary>
        /// Set by LoadDescription and read by buttonSave_Click. Saving relies on LoadDescription
        /// having resolved it for the object now on screen.
        /// </summary>
        private SqlSmoObject smoObject;
        /// <summary>
        /// Backing store for Connection. The four SQL helpers reach it through the property and
        /// read its State first, so if it is never assigned, that State read throws as soon as a
        /// data file or filegroup is loaded or saved, and the calling branch's catch reports the
        /// exception.
        /// </summary>
        private System.Data.SqlClient.SqlConnection connection;

        /// <summary>
        /// After construction smoObject is still null. It gets a value only when a lookup in
        /// LoadDescription succeeds, and the save handler reaches it only after its labelType
        /// check.
        /// </summary>
        public EditControl()
        {
            // Designer-generated setup for this partial class. LoadDescription and the save
            // handler write to labelName, labelFullName, labelType and tbProperty, so both depend
            // on this call having run first.
            InitializeComponent();
        }

        /// <summary>
        /// Text shown in labelName. It is display only.
        /// </summary>
        public string SmoText { get; set; }
        /// <summary>
        /// URN string of the selected object. It is cast to Urn and resolved on
        /// ExtendedProperties.Server.
        /// </summary>
        public string SmoName { get; set; }
        /// <summary>
        /// Text shown in labelFullName. It is display only.
        /// </summary>
        public string SmoFullName { get; set; }

        /// <summary>
        /// The connection used for the stored-procedure and catalog-view paths. This control never
        /// opens or closes it. The caller must open it before loading or saving files, filegroups,
        /// queues or user types; otherwise reads return null and writes are skipped.
        /// </summary>
        public System.Data.SqlClient.SqlConnection Connection
        {
            // Returns the same instance the caller assigned. The helpers use it directly for every
            // command they create, so all queries and procedure calls share one connection.
            get { return connection; }
            // Assignment does no check. Each helper tests the open state at the moment it runs, so
            // the caller may set the connection first and open it later, as long as it is open
            // before a load or save needs it.
            set { connection = value; }
        }

        /// <summary>
        /// Resolves SmoName to an object, shows its type name, and fills tbProperty with the
        /// MY_SMO_NAME property. Types are matched by exact equality, so a type not listed leaves
        /// tbProperty with whatever it held before. Each branch has its own catch, so a failure
        /// reading one object's property is reported and the lookup itself still counts as done.
        /// </summary>
        public void LoadDescription()
        {
            // Both labels are filled from the caller's properties before the lookup is tried, so
            // they show the caller's text even when the URN cannot be resolved.
            labelName.Text = SmoText;
            // SmoFullName is only shown. Finding the object uses SmoName alone, so a wrong full
            // name changes the display but not which object is edited.
            labelFullName.Text = SmoFullName;

            // Get SMO object itself
            try
            {
                // A malformed URN or a missing object throws here. The outer catch then reports
                // it, and labelType keeps its previous text.
                smoObject = ExtendedProperties.Server.GetSmoObject((Urn)SmoName);
                // t is null only until the next line assigns the runtime class of the resolved
                // object. That one Type value drives every branch test below.
                Type t = null;
                // The branches compare with ==, not with is. A subclass of a listed type therefore
                // matches no branch: labelType still shows its name, but tbProperty is not
                // touched.
                t = smoObject.GetType();
                // labelType is filled as soon as the object resolves. Save checks only that this
                // label is non-empty, so saving is possible even when reading the property failed
                // afterwards.
                labelType.Text = t.Name;

                // This is the pattern most branches below follow: cast smoObject, look up
                // MY_SMO_NAME in the object's ExtendedProperties, and copy its Value as text. The
                // cast cannot fail, because the exact type test has just matched.
                if (t == typeof(Microsoft.SqlServer.Management.Smo.ApplicationRole))
                {
                    // Only the property read is guarded here. Any failure goes to
                    // UnableToAccessSMO with this type, and LoadDescription then returns normally
                    // with smoObject and labelType already set by the outer block.
                    try
                    {
                        // The indexer yields null when the property has not been created yet. That
                        // case shows an empty box, and on save the property is added instead of
                        // updated.
                        if (((ApplicationRole)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            // The indexer runs a second time rather than being kept in a local.
                            // Value is turned into text with ToString, so a non-string property
                            // shows in its default text form. If the entry exists but its Value is
                            // null, ToString throws and the catch below reports it.
                            tbProperty.Text = ((ApplicationRole)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            // Clearing the box matters. Without it, text from the previously
                            // loaded object would stay visible and would be written to this object
                            // by the next save.
                            tbProperty.Text = string.Empty;
                        }
                        // Reached only when the read above did not throw. It writes the same type
                        // name the outer block already put in labelType.
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        // The matched type is passed, so the log entry names ApplicationRole
                        // rather than Object.
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Check))
                {
                    // Same read pattern as the branch above, with Check as the cast target. A
                    // failure is reported under Check.
                    try
                    {
                        // Looks up the property by the MY_SMO_NAME key, the same key the save
                        // handler writes, so what is shown here is what a save replaces.
                        if (((Check)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Check)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Column))
                {
                    try
                    {
                        // Example: if the column's MY_SMO_NAME value is the text Order total, the
                        // box shows Order total. If the column has no such property, the else
                        // branch empties the box.
                        if (((Column)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Column)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DatabaseRole))
                {
                    // DatabaseRole and ApplicationRole are separate runtime classes, so under
                    // exact matching each needs its own branch. Neither one can stand in for the
                    // other.
                    try
                    {
                        if (((DatabaseRole)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((DatabaseRole)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Database))
                {
                    try
                    {
                        // For a database, the property read here is the one set on the database
                        // itself, not on any object inside it. Objects inside resolve to their own
                        // types and branches.
                        if (((Database)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Database)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DatabaseDdlTrigger))
                {
                    // Database-level DDL triggers are a different class from Trigger, which has
                    // its own branch further down. A DDL trigger is matched only here.
                    try
                    {
                        if (((DatabaseDdlTrigger)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((DatabaseDdlTrigger)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DataFile))
                {
                    try
                    {
                        // df.Parent is the filegroup that holds the file. Its name and the file's
                        // own name are the two keys the SQL lookup and the save procedures use.
                        DataFile df = (DataFile)smoObject;
                        // Data files are read with SQL, keyed by parent filegroup name and file
                        // name, rather than through the object's collection. The save path uses
                        // the same key.
                        object val = GetFileExtenedPropertiesValue(df.Parent.Name, df.Name);
                        // A null result covers both a Connection that is not open and a file with
                        // no matching row. Either way the box is emptied, so a closed connection
                        // looks the same as a missing property.
                        if (val == null)
                        {
                            tbProperty.Text = string.Empty;
                        }
                        else
                        {
                            // A NULL value arrives as DBNull.Value, and its ToString() is an empty
                            // string.
                            tbProperty.Text = val.ToString();
                        }
                        // Set only when the SQL lookup and the conversion above did not throw. An
                        // error from the query lands in the catch below and is reported under
                        // DataFile.
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Default))
                {
                    // Default is the standalone default object. DefaultConstraint, handled next,
                    // is a separate class and needs its own branch under exact matching.
                    try
                    {
                        if (((Default)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Default)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DefaultConstraint))
                {
                    try
                    {
                        // A column's default constraint is read as its own object, selected by its
                        // own URN, apart from the column it belongs to.
                        if (((DefaultConstraint)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((DefaultConstraint)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        // Errors in this read are logged under DefaultConstraint, the matched
                        // type, and leave smoObject set for a later save.
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.ExtendedStoredProcedure))
                {
                    try
                    {
                        // A missing entry clears the box just as in the other object-model
                        // branches, and the save handler then adds the property instead of
                        // updating it.
                        if (((Microsoft.SqlServer.Management.Smo.ExtendedStoredProcedure)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.ExtendedStoredProcedure)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.FileGroup))
                {
                    // Filegroups bypass the object's ExtendedProperties collection for reading.
                    // The value shown comes from GetFileGroupExtenedPropertiesValue run on
                    // Connection.
                    try
                    {
                        FileGroup fg = (FileGroup)smoObject;
                        // Filegroups are read by name alone through SQL, mirroring the
                        // stored-procedure save path.
                        object val = GetFileGroupExtenedPropertiesValue(fg.Name);
                        // null means either the connection was not open or no filegroup has this
                        // name. Both cases show an empty box.
                        if (val == null)
                        {
                            tbProperty.Text = string.Empty;
                        }
                        else
                        {
                            // A FILESTREAM filegroup is still read and shown here. Only the save
                            // handler checks IsFileStream and refuses to write.
                            tbProperty.Text = val.ToString();
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.ForeignKey))
                {
                    try
                    {
                        if (((ForeignKey)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            // Example: a key whose stored value is the number 42 shows the text
                            // 42, because Value is turned into a string with ToString before it
                            // goes into the box.
                            tbProperty.Text = ((ForeignKey)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Index))
                {
                    try
                    {
                        // An index is selected by its own URN, so this reads the index's property,
                        // not the property of the table the index is on.
                        if (((Index)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Index)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.MessageType))
                {
                    // MessageType lives in the Smo.Broker namespace, which is not imported at the
                    // top of the file, so it is named in full in the test and in both casts.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.Broker.MessageType)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.Broker.MessageType)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.PartitionFunction))
                {
                    // Partition functions and partition schemes are separate classes with separate
                    // branches. Neither one matches the other's test.
                    try
                    {
                        if (((PartitionFunction)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((PartitionFunction)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.PartitionScheme))
                {
                    // Same read pattern as for partition functions. A failure is logged under
                    // PartitionScheme.
                    try
                    {
                        if (((PartitionScheme)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((PartitionScheme)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.PlanGuide))
                {
                    // A plan guide's property is read through its collection like the other
                    // object-model types. Errors go to UnableToAccessSMO under PlanGuide.
                    try
                    {
                        if (((PlanGuide)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((PlanGuide)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.RemoteServiceBinding))
                {
                    // Another Smo.Broker type, so it is written with its full namespace for the
                    // same reason as MessageType.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.Broker.RemoteServiceBinding)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.Broker.RemoteServiceBinding)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Rule))
                {
                    // Rule, like Default, is a standalone object with its own class and its own
                    // branch.
                    try
                    {
                        if (((Rule)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Rule)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Schema))
                {
                    // Only the schema's own property is read. Tables, views and other objects in
                    // the schema resolve to their own types and are handled by their own branches.
                    try
                    {
                        if (((Schema)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Schema)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.ServiceContract))
                {
                    // Service contracts are Smo.Broker types and follow the standard object-model
                    // read.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.Broker.ServiceContract)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.Broker.ServiceContract)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.ServiceQueue))
                {
                    // Load reads the queue through its object-model collection, while the save
                    // branch writes the value through a stored procedure. The box shows whatever
                    // the collection holds when it is read.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.Broker.ServiceQueue)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.Broker.ServiceQueue)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.ServiceRoute))
                {
                    // Service routes are read through the object model and also saved through it,
                    // unlike queues.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.Broker.ServiceRoute)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.Broker.ServiceRoute)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.SqlAssembly))
                {
                    // Assemblies follow the standard object-model read, keyed by MY_SMO_NAME.
                    try
                    {
                        if (((SqlAssembly)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((SqlAssembly)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.StoredProcedure))
                {
                    // StoredProcedure is the object-model class for a procedure inside a database.
                    // It is unrelated to MYSP and MYSP_ADD_RECORD, which the SQL helpers call by
                    // name.
                    try
                    {
                        if (((StoredProcedure)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((StoredProcedure)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Synonym))
                {
                    // Synonyms follow the standard read. The property belongs to the synonym
                    // object itself.
                    try
                    {
                        if (((Synonym)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Synonym)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Table))
                {
                    // Only the table's own property is read. Its columns, indexes and constraints
                    // are separate objects selected by their own URNs.
                    try
                    {
                        if (((Table)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Table)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Trigger))
                {
                    // Table and view triggers land here. Database DDL triggers were matched by
                    // their own branch earlier.
                    try
                    {
                        if (((Trigger)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Trigger)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.User))
                {
                    // Database users follow the standard object-model read, and their failures are
                    // reported under User.
                    try
                    {
                        if (((User)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((User)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedAggregate))
                {
                    // User-defined aggregates follow the standard object-model read.
                    try
                    {
                        if (((UserDefinedAggregate)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((UserDefinedAggregate)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedDataType))
                {
                    // UserDefinedDataType, UserDefinedType and UserDefinedTableType are three
                    // distinct classes under exact matching, so each has its own branch.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.UserDefinedDataType)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.UserDefinedDataType)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedFunction))
                {
                    // User-defined functions follow the standard object-model read.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.UserDefinedFunction)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.UserDefinedFunction)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedType))
                {
                    // As with queues, the value shown comes from the object-model collection,
                    // while saving writes through MyUpdateData or MyAddRecord on Connection.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.UserDefinedType)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.UserDefinedType)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedTableType))
                {
                    // User-defined table types are read and saved through the object model, unlike
                    // the user-defined types handled just above.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.UserDefinedTableType)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.UserDefinedTableType)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.View))
                {
                    // View is written in full because System.Windows.Forms, imported above, also
                    // has a type named View, so the short name would be ambiguous here.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.View)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.View)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                        labelType.Text = t.Name;
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.XmlSchemaCollection))
                {
                    // The last listed type. A runtime type that matches none of the branches
                    // raises no error, so the caller gets no sign that the property was not
                    // loaded.
                    try
                    {
                        if (((Microsoft.SqlServer.Management.Smo.XmlSchemaCollection)smoObject).ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tbProperty.Text = ((Microsoft.SqlServer.Management.Smo.XmlSchemaCollection)smoObject).ExtendedProperties[MY_SMO_NAME].Value.ToString();
                        }
                        else
                        {
                            tbProperty.Text = string.Empty;
                        }
                    }
                    catch (Exception e)
                    {
                        UnableToAccessSMO(e, t);
                    }
                }
            }
            catch (Exception e)
            {
                // The lookup failure is wrapped so the log names the step. typeof(object) is
                // passed because no object type is known at this point, so the logged name is
                // "Object".
                UnableToAccessSMO(new Exception("Exception from GetSmoObject()", e), typeof(object));
            }
        }

        /// <summary>
        /// Saves tbProperty as the MY_SMO_NAME property of smoObject. A non-empty labelType means
        /// LoadDescription resolved an object, so smoObject is not null in that case. The same
        /// exact-type dispatch as in LoadDescription chooses between the object model and the
        /// stored procedures.
        /// </summary>
        private void buttonSave_Click(object sender, EventArgs e)
        {
            if (labelType.Text != string.Empty)
            {
                // t is computed again from smoObject when the button is clicked, so the branch
                // taken follows the object from the latest successful lookup.
                Type t = smoObject.GetType();

                // For object-model types, an existing property's Value is replaced or a new one is
                // added, and Alter then sends the change to the server. Without Alter, the edit
                // stays only in the in-memory object.
                if (t == typeof(Microsoft.SqlServer.Management.Smo.ApplicationRole))
                {
                    try
                    {
                        // role is the same instance LoadDescription resolved, so its collection is
                        // the one the value was read from at load time.
                        ApplicationRole role = (ApplicationRole)smoObject;
                        if (role.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            // Example: the loaded text was old and the box now holds new, so the
                            // existing entry gets Value new and Alter writes it. An empty box
                            // writes an empty string; it does not remove the property.
                            role.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            // A new ExtendedProperty needs its parent object passed in so it is
                            // created against that object when Alter runs.
                            role.ExtendedProperties.Add(new ExtendedProperty(role, MY_SMO_NAME, tbProperty.Text));
                        }
                        role.Alter();
                    }
                    catch (Exception ex)
                    {
                        // Errors from the indexer, from Add or from Alter all end here and are
                        // logged under ApplicationRole. The click handler then returns normally.
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Check))
                {
                    try
                    {
                        // Exact-type dispatch guarantees this cast. check is the object resolved
                        // at load time.
                        Check check = (Check)smoObject;
                        if (check.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            check.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            check.ExtendedProperties.Add(new ExtendedProperty(check, MY_SMO_NAME, tbProperty.Text));
                        }
                        // Alter sends the pending property change for this constraint to the
                        // server.
                        check.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Column))
                {
                    try
                    {
                        Column column = (Column)smoObject;
                        // Existence is checked again on the same column object at save time. After
                        // a first successful add, the entry is in the collection, so a second save
                        // takes the update path.
                        if (column.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            column.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            column.ExtendedProperties.Add(new ExtendedProperty(column, MY_SMO_NAME, tbProperty.Text));
                        }
                        column.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DatabaseRole))
                {
                    try
                    {
                        // Same update-or-add pattern as for application roles, applied to a
                        // database role.
                        DatabaseRole role = (DatabaseRole)smoObject;
                        if (role.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            role.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            role.ExtendedProperties.Add(new ExtendedProperty(role, MY_SMO_NAME, tbProperty.Text));
                        }
                        role.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Database))
                {
                    try
                    {
                        Database db = (Database)smoObject;
                        if (db.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            db.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            // The new ExtendedProperty is tied to db, so Alter creates it at the
                            // database level.
                            db.ExtendedProperties.Add(new ExtendedProperty(db, MY_SMO_NAME, tbProperty.Text));
                        }
                        db.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DatabaseDdlTrigger))
                {
                    try
                    {
                        // Save path for database DDL triggers. It uses the same collection the
                        // load branch read from.
                        DatabaseDdlTrigger trigger = (DatabaseDdlTrigger)smoObject;
                        if (trigger.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            trigger.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            trigger.ExtendedProperties.Add(new ExtendedProperty(trigger, MY_SMO_NAME, tbProperty.Text));
                        }
                        trigger.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DataFile))
                {
                    try
                    {
                        DataFile df = (DataFile)smoObject;
                        // The existence check repeats the load query. A row whose value is NULL
                        // still counts as existing and takes the update path.
                        object val = GetFileExtenedPropertiesValue(df.Parent.Name, df.Name);
                        if (val != null)
                        {
                            // Parameters run from level zero down: OPTION_FILEGROUP with the group
                            // name, then LEVEL1_FILE with the file name.
                            MyUpdateData(OPTION_FILEGROUP, df.Parent.Name, LEVEL1_FILE, df.Name, tbProperty.Text);
                        }
                        else
                        {
                            // The add path runs when val was null. If Connection is not open, that
                            // null came from the closed-connection check and MyAddRecord does
                            // nothing as well, so the click changes nothing and shows no message.
                            MyAddRecord(OPTION_FILEGROUP, df.Parent.Name, LEVEL1_FILE, df.Name, tbProperty.Text);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors from the query or from the stored procedure both arrive here,
                        // reported under DataFile.
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Default))
                {
                    try
                    {
                        // Standard object-model save for a standalone default.
                        Default def = (Default)smoObject;
                        if (def.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            def.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            def.ExtendedProperties.Add(new ExtendedProperty(def, MY_SMO_NAME, tbProperty.Text));
                        }
                        def.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.DefaultConstraint))
                {
                    try
                    {
                        // Standard object-model save for a default constraint. It writes on the
                        // constraint, not on its column.
                        DefaultConstraint constraint = (DefaultConstraint)smoObject;
                        if (constraint.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            constraint.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            constraint.ExtendedProperties.Add(new ExtendedProperty(constraint, MY_SMO_NAME, tbProperty.Text));
                        }
                        constraint.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.ExtendedStoredProcedure))
                {
                    try
                    {
                        // Same update-or-add pattern. The fully qualified name only restates the
                        // imported Smo namespace.
                        Microsoft.SqlServer.Management.Smo.ExtendedStoredProcedure xp = (Microsoft.SqlServer.Management.Smo.ExtendedStoredProcedure)smoObject;
                        if (xp.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            xp.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            xp.ExtendedProperties.Add(new ExtendedProperty(xp, MY_SMO_NAME, tbProperty.Text));
                        }
                        xp.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.FileGroup))
                {
                    try
                    {
                        // The FILESTREAM check on the next lines runs before any query, so such a
                        // filegroup triggers no database call.
                        FileGroup fg = (FileGroup)smoObject;
                        // FILESTREAM filegroups are rejected before any read or write. The return
                        // leaves the handler, so nothing is saved.
                        if (fg.IsFileStream)
                        {
                            MessageBox.Show(FILESTREAM_FILEGROUP_NOT_SUPPORTED);
                            return;
                        }
                        // The check is made again at save time rather than reusing the loaded
                        // value, so a property created elsewhere since loading is updated rather
                        // than added twice.
                        object val = GetFileGroupExtenedPropertiesValue(fg.Name);
                        // A non-null val includes DBNull from a NULL column, so a row with no
                        // value still takes the update path.
                        if (val != null)
                        {
                            // Both lower level names are null, so the stored procedures receive
                            // DBNull for them and act on the filegroup level.
                            MyUpdateData(OPTION_FILEGROUP, fg.Name, null, null, tbProperty.Text);
                        }
                        else
                        {
                            // Example: filegroup Archive with no stored value gives val null, so
                            // MyAddRecord runs with OPTION_FILEGROUP, Archive, DBNull for both
                            // level names and the box text.
                            MyAddRecord(OPTION_FILEGROUP, fg.Name, null, null, tbProperty.Text);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Query or procedure errors are reported under FileGroup. The FILESTREAM
                        // case never gets here because it shows its message and returns first.
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.ForeignKey))
                {
                    try
                    {
                        // Standard object-model save for a foreign key.
                        ForeignKey fk = (ForeignKey)smoObject;
                        if (fk.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            fk.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            fk.ExtendedProperties.Add(new ExtendedProperty(fk, MY_SMO_NAME, tbProperty.Text));
                        }
                        fk.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Index))
                {
                    try
                    {
                        // Standard object-model save for an index. It writes the index's own
                        // property.
                        Index index = (Index)smoObject;
                        if (index.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            index.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            index.ExtendedProperties.Add(new ExtendedProperty(index, MY_SMO_NAME, tbProperty.Text));
                        }
                        index.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.MessageType))
                {
                    try
                    {
                        // Broker type, named in full because Smo.Broker is not imported.
                        Microsoft.SqlServer.Management.Smo.Broker.MessageType messageType = (Microsoft.SqlServer.Management.Smo.Broker.MessageType)smoObject;
                        if (messageType.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            messageType.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            messageType.ExtendedProperties.Add(new ExtendedProperty(messageType, MY_SMO_NAME, tbProperty.Text));
                        }
                        messageType.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.PartitionFunction))
                {
                    try
                    {
                        // Standard save for a partition function. function here is a local name
                        // only.
                        PartitionFunction function = (PartitionFunction)smoObject;
                        if (function.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            function.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            function.ExtendedProperties.Add(new ExtendedProperty(function, MY_SMO_NAME, tbProperty.Text));
                        }
                        function.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.PartitionScheme))
                {
                    try
                    {
                        // Standard save for a partition scheme.
                        PartitionScheme scheme = (PartitionScheme)smoObject;
                        if (scheme.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            scheme.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            scheme.ExtendedProperties.Add(new ExtendedProperty(scheme, MY_SMO_NAME, tbProperty.Text));
                        }
                        scheme.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.PlanGuide))
                {
                    try
                    {
                        // Standard save for a plan guide.
                        PlanGuide guide = (PlanGuide)smoObject;
                        if (guide.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            guide.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            guide.ExtendedProperties.Add(new ExtendedProperty(guide, MY_SMO_NAME, tbProperty.Text));
                        }
                        guide.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.RemoteServiceBinding))
                {
                    try
                    {
                        // Broker type named in full. It uses the same update-or-add pattern.
                        Microsoft.SqlServer.Management.Smo.Broker.RemoteServiceBinding binding = (Microsoft.SqlServer.Management.Smo.Broker.RemoteServiceBinding)smoObject;
                        if (binding.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            binding.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            binding.ExtendedProperties.Add(new ExtendedProperty(binding, MY_SMO_NAME, tbProperty.Text));
                        }
                        binding.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Rule))
                {
                    try
                    {
                        // Standard save for a rule.
                        Rule rule = (Rule)smoObject;
                        if (rule.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            rule.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            rule.ExtendedProperties.Add(new ExtendedProperty(rule, MY_SMO_NAME, tbProperty.Text));
                        }
                        rule.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Schema))
                {
                    try
                    {
                        // Standard save for a schema. It writes the schema's own property only.
                        Schema schema = (Schema)smoObject;
                        if (schema.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            schema.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            schema.ExtendedProperties.Add(new ExtendedProperty(schema, MY_SMO_NAME, tbProperty.Text));
                        }
                        schema.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.ServiceContract))
                {
                    try
                    {
                        // Broker service contract, saved through the object model.
                        Microsoft.SqlServer.Management.Smo.Broker.ServiceContract contract = (Microsoft.SqlServer.Management.Smo.Broker.ServiceContract)smoObject;
                        if (contract.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            contract.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            contract.ExtendedProperties.Add(new ExtendedProperty(contract, MY_SMO_NAME, tbProperty.Text));
                        }
                        contract.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.ServiceQueue))
                {
                    try
                    {
                        Microsoft.SqlServer.Management.Smo.Broker.ServiceQueue queue = (Microsoft.SqlServer.Management.Smo.Broker.ServiceQueue)smoObject;
                        // Existence is judged from the queue's object-model collection, while the
                        // write goes through a stored procedure at schema level with LEVEL1_QUEUE
                        // and the queue name.
                        if (queue.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            // Example: queue q1 in schema sales sends option OPTION_SCHEMA, schema
                            // sales, LEVEL1_QUEUE, q1 and the box text to MyUpdateData.
                            MyUpdateData(OPTION_SCHEMA, queue.Schema, LEVEL1_QUEUE, queue.Name, tbProperty.Text);
                        }
                        else
                        {
                            MyAddRecord(OPTION_SCHEMA, queue.Schema, LEVEL1_QUEUE, queue.Name, tbProperty.Text);
                        }
                        // Alter runs after the stored-procedure call. Nothing in the queue's
                        // in-memory collection was changed in this branch, so the value is written
                        // only by that procedure, and only if Connection is open.
                        queue.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Broker.ServiceRoute))
                {
                    try
                    {
                        // Service routes, unlike queues, are saved entirely through the object
                        // model.
                        Microsoft.SqlServer.Management.Smo.Broker.ServiceRoute route = (Microsoft.SqlServer.Management.Smo.Broker.ServiceRoute)smoObject;
                        if (route.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            route.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            route.ExtendedProperties.Add(new ExtendedProperty(route, MY_SMO_NAME, tbProperty.Text));
                        }
                        route.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.SqlAssembly))
                {
                    try
                    {
                        // Standard save for an assembly.
                        SqlAssembly assembly = (SqlAssembly)smoObject;
                        if (assembly.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            assembly.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            assembly.ExtendedProperties.Add(new ExtendedProperty(assembly, MY_SMO_NAME, tbProperty.Text));
                        }
                        assembly.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.StoredProcedure))
                {
                    try
                    {
                        // Standard object-model save for a stored procedure object. It does not go
                        // through MYSP.
                        StoredProcedure procedure = (StoredProcedure)smoObject;
                        if (procedure.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            procedure.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            procedure.ExtendedProperties.Add(new ExtendedProperty(procedure, MY_SMO_NAME, tbProperty.Text));
                        }
                        procedure.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Synonym))
                {
                    try
                    {
                        // Standard save for a synonym.
                        Synonym synonym = (Synonym)smoObject;
                        if (synonym.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            synonym.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            synonym.ExtendedProperties.Add(new ExtendedProperty(synonym, MY_SMO_NAME, tbProperty.Text));
                        }
                        synonym.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Table))
                {
                    try
                    {
                        // Standard save for a table. Only the table-level property changes.
                        Table table = (Table)smoObject;
                        if (table.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            table.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            table.ExtendedProperties.Add(new ExtendedProperty(table, MY_SMO_NAME, tbProperty.Text));
                        }
                        table.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.Trigger))
                {
                    try
                    {
                        // Standard save for a table or view trigger.
                        Trigger trigger = (Trigger)smoObject;
                        if (trigger.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            trigger.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            trigger.ExtendedProperties.Add(new ExtendedProperty(trigger, MY_SMO_NAME, tbProperty.Text));
                        }
                        trigger.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.User))
                {
                    try
                    {
                        // Standard save for a database user.
                        User user = (User)smoObject;
                        if (user.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            user.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            user.ExtendedProperties.Add(new ExtendedProperty(user, MY_SMO_NAME, tbProperty.Text));
                        }
                        user.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedAggregate))
                {
                    try
                    {
                        // Standard save for a user-defined aggregate.
                        UserDefinedAggregate aggregate = (UserDefinedAggregate)smoObject;
                        if (aggregate.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            aggregate.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            aggregate.ExtendedProperties.Add(new ExtendedProperty(aggregate, MY_SMO_NAME, tbProperty.Text));
                        }
                        aggregate.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedDataType))
                {
                    try
                    {
                        // Standard save for a user-defined data type, through the object model
                        // rather than a stored procedure.
                        Microsoft.SqlServer.Management.Smo.UserDefinedDataType dataType = (Microsoft.SqlServer.Management.Smo.UserDefinedDataType)smoObject;
                        if (dataType.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            dataType.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            dataType.ExtendedProperties.Add(new ExtendedProperty(dataType, MY_SMO_NAME, tbProperty.Text));
                        }
                        dataType.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedFunction))
                {
                    try
                    {
                        // Standard save for a user-defined function.
                        Microsoft.SqlServer.Management.Smo.UserDefinedFunction function = (Microsoft.SqlServer.Management.Smo.UserDefinedFunction)smoObject;
                        if (function.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            function.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            function.ExtendedProperties.Add(new ExtendedProperty(function, MY_SMO_NAME, tbProperty.Text));
                        }
                        function.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedType))
                {
                    try
                    {
                        Microsoft.SqlServer.Management.Smo.UserDefinedType userType = (Microsoft.SqlServer.Management.Smo.UserDefinedType)smoObject;
                        // As with queues, existence is read from the object-model collection. The
                        // value is written through a stored procedure at schema level with
                        // LEVEL1_TYPE and the type name.
                        if (userType.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            // Example: type Money in schema dbo sends OPTION_SCHEMA, dbo,
                            // LEVEL1_TYPE, Money and the box text.
                            MyUpdateData(OPTION_SCHEMA, userType.Schema, LEVEL1_TYPE, userType.Name, tbProperty.Text);
                        }
                        else
                        {
                            // This branch calls no Alter. MyAddRecord alone creates the property,
                            // and only when Connection is open.
                            MyAddRecord(OPTION_SCHEMA, userType.Schema, LEVEL1_TYPE, userType.Name, tbProperty.Text);
                        }
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.UserDefinedTableType))
                {
                    try
                    {
                        // Standard object-model save for a table type.
                        Microsoft.SqlServer.Management.Smo.UserDefinedTableType tableType = (Microsoft.SqlServer.Management.Smo.UserDefinedTableType)smoObject;
                        if (tableType.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            tableType.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            tableType.ExtendedProperties.Add(new ExtendedProperty(tableType, MY_SMO_NAME, tbProperty.Text));
                        }
                        tableType.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.View))
                {
                    try
                    {
                        // Cast uses the full name to avoid the clash with
                        // System.Windows.Forms.View.
                        Microsoft.SqlServer.Management.Smo.View view = (Microsoft.SqlServer.Management.Smo.View)smoObject;
                        if (view.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            view.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            view.ExtendedProperties.Add(new ExtendedProperty(view, MY_SMO_NAME, tbProperty.Text));
                        }
                        view.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
                else if (t == typeof(Microsoft.SqlServer.Management.Smo.XmlSchemaCollection))
                {
                    try
                    {
                        // Last type handled. For any other runtime type the click does nothing and
                        // shows no message.
                        Microsoft.SqlServer.Management.Smo.XmlSchemaCollection collection = (Microsoft.SqlServer.Management.Smo.XmlSchemaCollection)smoObject;
                        if (collection.ExtendedProperties[MY_SMO_NAME] != null)
                        {
                            collection.ExtendedProperties[MY_SMO_NAME].Value = tbProperty.Text;
                        }
                        else
                        {
                            collection.ExtendedProperties.Add(new ExtendedProperty(collection, MY_SMO_NAME, tbProperty.Text));
                        }
                        collection.Alter();
                    }
                    catch (Exception ex)
                    {
                        UnableToModifySMO(ex, t);
                    }
                }
            }
        }

        /// <summary>
        /// Shows the failure together with the exception message. It then logs the object type name
        /// as a separate entry before logging and sending the full exception, so the type appears
        /// ahead of the details in the log.
        /// </summary>
        private void UnableToAccessSMO(Exception e, Type t)
        {
            // e.Message follows after a space. For the wrapped lookup failure this is the
            // wrapper's own text, so the inner cause appears only in the logged exception.
            MessageBox.Show(SMO_OBJECT_ACCESS_FAILED + " " + e.Message);
            // t.Name is "Object" when the lookup itself failed.
            ErrorLibrary.ErrorLogger.Log(new Exception("SMO_OBJECT_ACCESS_FAILED: " + t.Name));
            // The whole exception object, including any inner exception, goes to LogAndSendFile
            // after the type-name entry.
            ErrorLibrary.ErrorLogger.LogAndSendFile(e);
        }

        /// <summary>
        /// The save-side counterpart of UnableToAccessSMO, with the same order: message, type name,
        /// then full exception.
        /// </summary>
        private void UnableToModifySMO(Exception e, Type t)
        {
            // Called only from the save branches' catch blocks, so the click handler returns
            // normally after the message closes.
            MessageBox.Show(SMO_OBJECT_CHANGE_FAILED + " " + e.Message);
            // t is the matched type in every call. No save path passes typeof(object), so this
            // entry always names a real object class.
            ErrorLibrary.ErrorLogger.Log(new Exception("SMO_OBJECT_CHANGE_FAILED: " + t.Name));
            // The original exception from the indexer, Alter or SqlClient is passed as is.
            ErrorLibrary.ErrorLogger.LogAndSendFile(e);
        }

        /// <summary>
        /// Writes the value of an existing property through the stored procedure named by MYSP on
        /// Connection. It is used for data files, filegroups, queues and user types, which are not
        /// altered through the object model. Nothing runs unless the connection is already open.
        /// Exceptions are not caught here; they reach the caller's catch and UnableToModifySMO.
        /// </summary>
        private void MyUpdateData(string opt, string szschema, string sz1, string sz2, string szval)
        {
            // Only the Open state passes. Closed, Connecting, Broken and any other state skip the
            // write without error, and the caller is not told that it was skipped.
            if (Connection.State == System.Data.ConnectionState.Open)
            {
                // Declared outside the try so the finally block can see it. It stays null only if
                // the constructor never ran.
                System.Data.SqlClient.SqlCommand cmd = null;
                try
                {
                    cmd = new System.Data.SqlClient.SqlCommand();
                    // The command runs on the caller's connection as it is, and no transaction is
                    // set on it here.
                    cmd.Connection = Connection;
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    // CommandText holds only the procedure name. With CommandType.StoredProcedure,
                    // SqlClient sends the parameters by name, so their order below does not matter
                    // to the server.
                    cmd.CommandText = MYSP;

                    // Example, data file f1 in group G: option OPTION_FILEGROUP, schema G, name1
                    // LEVEL1_FILE, name2 f1. For the filegroup G itself, name1 and name2 are
                    // DBNull.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@option", opt));
                    // @schema carries the level-zero name: the filegroup name for files and
                    // filegroups, and the schema name for queues and types.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@schema", szschema));
                    // Null and empty level names are both sent as DBNull. A filegroup-level call
                    // that passes null for both names therefore addresses the filegroup itself,
                    // not a file inside it.
                    if (string.IsNullOrEmpty(sz1))
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name1", System.DBNull.Value));
                    }
                    else
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name1", sz1));
                    }
                    if (string.IsNullOrEmpty(sz2))
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name2", System.DBNull.Value));
                    }
                    else
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name2", sz2));
                    }
                    // The property name is always MY_SMO_NAME, the same key the object-model
                    // branches read and write. Both paths therefore act on one property.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@propertyName", MY_SMO_NAME));
                    // szval is the text box content. An empty box sends an empty string, not
                    // DBNull, because only the two level names get the DBNull mapping.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@propertyValue", szval));
                    // The row count is not checked, so an update that matches nothing does not
                    // raise an error here.
                    cmd.ExecuteNonQuery();
                }
                finally
                {
                    // The test covers a constructor failure that leaves cmd null.
                    if (cmd != null)
                    {
                        // Disposing the command leaves Connection open. The caller keeps ownership
                        // of it.
                        cmd.Dispose();
                    }
                }
            }
        }

        /// <summary>
        /// Creates the property through the stored procedure named by MYSP_ADD_RECORD. It sends the
        /// same parameter set as MyUpdateData, so both procedures must accept identical parameter
        /// names. It does nothing when the connection is not open.
        /// </summary>
        private void MyAddRecord(string opt, string szschema, string sz1, string sz2, string szval)
        {
            // Same open-state gate as MyUpdateData. A connection that is not open means the
            // property is not created and no exception is raised.
            if (Connection.State == System.Data.ConnectionState.Open)
            {
                System.Data.SqlClient.SqlCommand cmd = null;
                try
                {
                    cmd = new System.Data.SqlClient.SqlCommand();
                    cmd.Connection = Connection;
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    // Only the procedure name differs from MyUpdateData. Callers choose between
                    // the two from an existence check made just before.
                    cmd.CommandText = MYSP_ADD_RECORD;

                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@option", opt));
                    // Level-zero name, carried the same way as in MyUpdateData.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@schema", szschema));
                    // The same null or empty to DBNull mapping as MyUpdateData, so add and update
                    // address the same level for the same arguments.
                    if (string.IsNullOrEmpty(sz1))
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name1", System.DBNull.Value));
                    }
                    else
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name1", sz1));
                    }
                    if (string.IsNullOrEmpty(sz2))
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name2", System.DBNull.Value));
                    }
                    else
                    {
                        cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@name2", sz2));
                    }
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@propertyName", MY_SMO_NAME));
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@propertyValue", szval));
                    // A SqlException raised by the procedure is not caught here. The finally
                    // disposes the command and the exception reaches the save branch's catch.
                    cmd.ExecuteNonQuery();
                }
                finally
                {
                    if (cmd != null)
                    {
                        // Disposing the command does not close the shared connection.
                        cmd.Dispose();
                    }
                }
            }
        }

        /// <summary>
        /// Reads the stored value for one data file with a parameterized query against the catalog
        /// views. It returns null when Connection is not open or no row matches. A NULL column
        /// comes back as DBNull.Value, not null. DBNull.Value.ToString() gives an empty string, so
        /// LoadDescription shows an empty box either way. On save, though, DBNull counts as
        /// "exists" and takes the update path.
        /// </summary>
        private object GetFileExtenedPropertiesValue(string szgroup, string szname)
        {
            // Only an Open connection is queried. Any other state falls through to the final
            // return null, the same result as finding no row.
            if (Connection.State == System.Data.ConnectionState.Open)
            {
                System.Data.SqlClient.SqlCommand cmd = null;
                // Kept separate from cmd so the finally can close the reader even when the return
                // happens inside the try.
                System.Data.SqlClient.SqlDataReader dr = null;

                try
                {
                    cmd = new System.Data.SqlClient.SqlCommand();
                    cmd.Connection = Connection;
                    // Text command, so the SQL below is sent as written, with the two names bound
                    // as parameters.
                    cmd.CommandType = System.Data.CommandType.Text;
                    // The file is matched by its filegroup's data_space_id and its own name, so
                    // two files with the same name in different groups stay apart. If the group
                    // name is unknown, the subquery yields NULL, nothing matches, and no rows come
                    // back.
                    cmd.CommandText = @"select property_value from sys.database_files 
                        where data_space_id=(select data_space_id from sys.filegroups where name=@gname) 
                        and name=@dname";
                    // The names are passed as parameters rather than pasted into the SQL text, so
                    // quotes in a file or group name need no escaping.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@gname", szgroup));
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@dname", szname));
                    // The reader holds the connection busy until it is closed in the finally
                    // block.
                    dr = cmd.ExecuteReader();
                    // HasRows is checked first, so Read is never called on an empty result. Only
                    // the first matching row is read, and any further rows are ignored.
                    if (!dr.HasRows)
                    {
                        // Returning here still runs the finally block, so the reader is closed and
                        // the command disposed before the caller continues.
                        return null;
                    }
                    // Read's result is not checked. HasRows being true means this first call finds
                    // a row.
                    dr.Read();
                    // The value is taken before the finally block runs. The reader is then closed,
                    // and the returned object no longer depends on it.
                    return dr["property_value"];
                }
                finally
                {
                    // The reader must be closed before the shared Connection can run another
                    // command. The save path calls this method and then runs a stored procedure on
                    // the same connection.
                    if (dr != null)
                    {
                        dr.Close();
                    }
                    if (cmd != null)
                    {
                        cmd.Dispose();
                    }
                }
            }
            // Reached only when the connection was not open. Callers cannot tell this from a file
            // with no row.
            return null;
        }

        /// <summary>
        /// Same contract as GetFileExtenedPropertiesValue, keyed only by filegroup name. It returns
        /// null when the connection is closed or the group is unknown, and DBNull.Value when the
        /// column is NULL.
        /// </summary>
        private object GetFileGroupExtenedPropertiesValue(string szgroup)
        {
            // Same open-state gate as the file lookup.
            if (Connection.State == System.Data.ConnectionState.Open)
            {
                System.Data.SqlClient.SqlCommand cmd = null;
                System.Data.SqlClient.SqlDataReader dr = null;

                try
                {
                    cmd = new System.Data.SqlClient.SqlCommand();
                    cmd.Connection = Connection;
                    cmd.CommandType = System.Data.CommandType.Text;
                    // A name matches at most one row, because filegroup names are unique within a
                    // database.
                    cmd.CommandText = @"select property_value 
                        from sys.filegroups 
                        where name=@gname";
                    // The group name is bound as a parameter, as in the file query.
                    cmd.Parameters.Add(new System.Data.SqlClient.SqlParameter("@gname", szgroup));
                    dr = cmd.ExecuteReader();
                    // An unknown group name gives no rows, so the method returns null and the
                    // caller treats the property as absent.
                    if (!dr.HasRows)
                    {
                        return null;
                    }
                    dr.Read();
                    // A NULL column comes back as DBNull.Value, which the save path treats as an
                    // existing row.
                    return dr["property_value"];
                }
                finally
                {
                    // Closing the reader here frees the shared connection for the next command, as
                    // in the file lookup above.
                    if (dr != null)
                    {
                        dr.Close();
                    }
                    if (cmd != null)
                    {
                        cmd.Dispose();
                    }
                }
            }
            // Closed-connection result, which looks the same as an unknown filegroup.
            return null;
        }

        #region Dispose
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components is created by the designer only when the form needs it, so it can be
            // null. base.Dispose must still run in every case.
            if (disposing && (components != null))
            {
                // components holds the designer's non-control components. Child controls are
                // disposed by base.Dispose.
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

    }
}
