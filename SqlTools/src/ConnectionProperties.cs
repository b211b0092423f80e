/*
 * Collects SQL Server connection settings for editing in a Windows Forms property grid and builds
 * a connection string from them on request. Each public property only reads or writes one private
 * field. The attributes decide how the grid groups, describes and edits each entry, and no setter
 * validates a value or reacts to a change. Credentials and the integrated security switch are
 * public fields, and data source and catalog are internal properties, so none of them appear in
 * the grid and code must set them directly. GetConnectionString reads every field in a fixed order
 * and appends a "Key=Value;" pair for each one that is set, or that differs from the value it
 * compares against.
 */
using System;

namespace SqlTools
{
    /// <summary>
    /// Holds the settings shown in a property grid. GetConnectionString writes a key only when its
    /// value differs from the value this class treats as the default, so unchanged settings stay
    /// out of the string.
    /// </summary>
    [System.ComponentModel.DefaultProperty("Data Source")]
    public class ConnectionProperties
    {
        private bool _multipleActiveResultSets;
        private string _networkLibrary;
        private string _transactionBinding;
        private string _typeSystemVersion;
        private string _workstationId;
        private bool _asynchronousProcessing;
        private string _currentLanguage;
        private bool _enlist;
        private short _loadBalanceTimeout;
        /// <summary>
        /// Backs the MinPoolSize property. It starts at zero, and GetConnectionString treats zero
        /// as unset, so a fresh instance writes no Min Pool Size key.
        /// </summary>
        private short _maxPoolSize;
        private bool _pooling;
        private bool _replication;
        private bool _encrypt;
        /// <summary>
        /// Read only when _integratedSecurity is false. Otherwise GetConnectionString leaves the
        /// password out of the string.
        /// </summary>
        public string _password;
        private bool _persistSecurityInfo;
        private bool _trustServerCertificate;
        /// <summary>
        /// Read only when _integratedSecurity is false, the same as _password.
        /// </summary>
        public string _userId;
        private string _attachDbFilename;
        private bool _contextConnection;
        /// <summary>
        /// Reached only through DataSource1. Null, empty or whitespace text leaves the Data Source
        /// key out of the string altogether.
        /// </summary>
        private string _dataSource;
        private string _failoverPartner;
        /// <summary>
        /// Reached only through the internal InitialCatalog property and appended verbatim, so
        /// unlike the credentials the name never passes through KeyValue quoting.
        /// </summary>
        private string _initialCatalog;
        private bool _userInstance;
        /// <summary>
        /// GetConnectionString uses this field as the buffer it appends to and then returns. No
        /// property exposes it, so callers get the string only as that method's return value.
        /// </summary>
        private string _connectionString;

        /// <summary>
        /// GetConnectionString treats 8192 as the default and omits it. If this initial value
        /// changes, the comparison there must change with it.
        /// </summary>
        private short _packetSize = 8192;
        /// <summary>
        /// Comes from SqlHelper.ExecutableName. The grid shows it read-only, but code can still
        /// assign it through the setter.
        /// </summary>
        private string _applicationName = SqlHelper.ExecutableName;
        /// <summary>
        /// GetConnectionString compares against 15, not 60. So a fresh instance always emits
        /// "Connect Timeout=60;".
        /// </summary>
        private short _connectTimeout = 60;
        /// <summary>
        /// Enlist starts true, and only a false value is written to the string.
        /// </summary>
        private bool _enlistInternal = true;
        /// <summary>
        /// Backs the MaxPoolSize property. GetConnectionString omits it while it equals this
        /// initial 100 and otherwise writes it under Max Pool Size, so this initializer and that
        /// comparison must change together.
        /// </summary>
        private short _minPoolSize = 100;
        /// <summary>
        /// Pooling starts true, and only a false value is written to the string.
        /// </summary>
        private bool _poolingInternal = true;
        /// <summary>
        /// Defaults to true. While it is true, user ID and password are never written and
        /// "Integrated Security=SSPI;" is appended instead.
        /// </summary>
        public bool _integratedSecurity = true;

        /// <summary>
        /// All starting values come from the field initializers: packet size 8192, connect timeout
        /// 60, max pool size 100, Enlist, Pooling and integrated security on, and the application
        /// name from SqlHelper.ExecutableName.
        /// </summary>
        public ConnectionProperties()
        {
        }

        /// <summary>
        /// Written as "MultipleActiveResultSets=True;" only when true. False adds nothing, so the
        /// string never states this setting as off.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Advanced"),
        System.ComponentModel.Description("When true, multiple result sets can be returned and read from one connection."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool MultipleActiveResultSets
        {
            get
            {
                return _multipleActiveResultSets;
            }
            set
            {
                _multipleActiveResultSets = value;
            }
        }

        /// <summary>
        /// The converter offers four library names but also accepts typed text. GetConnectionString
        /// emits only an exact lowercase match from that list, so any other value produces no key
        /// at all.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Advanced"),
        System.ComponentModel.Description("The network library used to establish the connection to an instance of Sql Server."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false),
        System.ComponentModel.TypeConverterAttribute(typeof(NetworkLibraryConverter))]
        public string NetworkLibrary
        {
            get
            {
                return _networkLibrary;
            }
            set
            {
                // The setter stores the text exactly as given. Because the switch in
                // GetConnectionString is case-sensitive, "dbmssocn" yields "Network
                // Library=DBMSSOCN;", while "DBMSSOCN" typed in upper case matches no case and
                // adds nothing.
                _networkLibrary = value;
            }
        }

        /// <summary>
        /// Any value other than 8192 is written. For example, 4096 gives "Packet Size=4096;".
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Advanced"),
        System.ComponentModel.Description("Size in bytes of network packet. used to communicate with an instance of Sql Server."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public short PacketSize
        {
            get
            {
                return _packetSize;
            }
            set
            {
                // No range check is done here. Zero or a negative short is kept and, because it
                // differs from 8192, written as it stands, so zero gives "Packet Size=0;".
                _packetSize = value;
            }
        }

        /// <summary>
        /// Only "Implicit Unbind" and "Explicit Unbind" are emitted, and the match is
        /// case-sensitive. Any other text is dropped.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Advanced"),
        System.ComponentModel.Description("Indicates binding behaviour of connection to System.Transactions Transaction when enlisted."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false),
        System.ComponentModel.TypeConverterAttribute(typeof(TransactionBindingConverter))]
        public string TransactionBinding
        {
            get
            {
                return _transactionBinding;
            }
            set
            {
                // Stored as typed. A lowercase "implicit unbind" falls through every case of the
                // switch in GetConnectionString and leaves Transaction Binding out.
                _transactionBinding = value;
            }
        }

        /// <summary>
        /// Only "Latest", "SQL Server 2005" and "SQL Server 2000" are emitted, and the match is
        /// exact. Any other text is dropped.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Advanced"),
        System.ComponentModel.Description("Indicates which server type system the provider will expose through the DataReader."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false),
        System.ComponentModel.TypeConverterAttribute(typeof(TypeSystemVersionConverter))]
        public string TypeSystemVersion
        {
            get
            {
                return _typeSystemVersion;
            }
            set
            {
                _typeSystemVersion = value;
            }
        }

        /// <summary>
        /// The grid shows this read-only. A blank or whitespace value keeps "Application Name" out
        /// of the string.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Context"),
        System.ComponentModel.Description("The name of the application."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(true)]
        public string ApplicationName
        {
            get
            {
                return _applicationName;
            }
            set
            {
                // The value is appended verbatim after "Application Name=", so the string carries
                // whatever SqlHelper.ExecutableName or a later assignment put here.
                _applicationName = value;
            }
        }

        /// <summary>
        /// Any non-blank text is appended verbatim after "Workstation ID=". Unlike the user ID and
        /// password, it does not go through KeyValue, so nothing is quoted.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Context"),
        System.ComponentModel.Description("The name of the workstation connecting to Sql Server."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public string WorkstationId
        {
            get
            {
                return _workstationId;
            }
            set
            {
                _workstationId = value;
            }
        }

        /// <summary>
        /// Written as "Asynchronous Processing=True;" only when true. False adds nothing.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Initialization"),
        System.ComponentModel.Description("When true, enables usage of the Asynchronous functionality in the .NET Framework Data Provider."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool AsynchronousProcessing
        {
            get
            {
                return _asynchronousProcessing;
            }
            set
            {
                _asynchronousProcessing = value;
            }
        }

        /// <summary>
        /// Written whenever the value is not 15, which includes the initial 60.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Initialization"),
        System.ComponentModel.Description("The length of time (in seconds) to wait for connection to the server before terminating the attempt and generating an error."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public short ConnectTimeout
        {
            get
            {
                return _connectTimeout;
            }
            set
            {
                // Every value except 15 is written, so 30 gives "Connect Timeout=30;" and zero
                // gives "Connect Timeout=0;".
                _connectTimeout = value;
            }
        }

        /// <summary>
        /// Written verbatim as "Current Language=&lt;name&gt;;" when it has non-whitespace text.
        /// Null, empty or spaces leave the key out.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Initialization"),
        System.ComponentModel.Description("The Sql Server Language record name."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public string CurrentLanguage
        {
            get
            {
                return _currentLanguage;
            }
            set
            {
                _currentLanguage = value;
            }
        }

        /// <summary>
        /// Backed by _enlistInternal, which starts true. Clearing it in the grid produces
        /// "Enlist=False;", and setting it back to true removes the key again.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Pooling"),
        System.ComponentModel.Description("Session in a Componenet Services (or MTS, if you are using Microsoft Windows NT) environment should automatically be enlisted in a global transaction where required"),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool Enlist
        {
            get
            {
                return _enlistInternal;
            }
            set
            {
                _enlistInternal = value;
            }
        }

        /// <summary>
        /// Zero is treated as unset and omitted. For example, 30 gives "Load Balance Timeout=30;".
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Pooling"),
        System.ComponentModel.Description("The minimum amount of time (in seconds) for this connection to live in the pool before being destroyed."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public short LoadBalanceTimeout
        {
            get
            {
                return _loadBalanceTimeout;
            }
            set
            {
                // Negative values are not rejected and are written like any other non-zero value,
                // so only exactly zero keeps the key out.
                _loadBalanceTimeout = value;
            }
        }

        /// <summary>
        /// Reads and writes _minPoolSize, so the value set here is the one compared with 100 and
        /// written as Max Pool Size. For example, 50 gives "Max Pool Size=50;".
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Pooling"),
        System.ComponentModel.Description("The maximum number of connections allowed in the pool."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public short MaxPoolSize
        {
            get
            {
                return _minPoolSize;
            }
            set
            {
                _minPoolSize = value;
            }
        }

        /// <summary>
        /// Reads and writes _maxPoolSize, so the value set here is written as Min Pool Size
        /// whenever it is not zero. For example, 5 gives "Min Pool Size=5;".
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Pooling"),
        System.ComponentModel.Description("The minimum number of connections allowed in the pool."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public short MinPoolSize
        {
            get
            {
                return _maxPoolSize;
            }
            set
            {
                _maxPoolSize = value;
            }
        }

        /// <summary>
        /// Backed by _poolingInternal, which starts true. Only turning it off adds
        /// "Pooling=False;".
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Pooling"),
        System.ComponentModel.Description("When true, the connection object is drawn from the approperiate pool, or if necessary, is created and added to the approperiate pool."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool Pooling
        {
            get
            {
                return _poolingInternal;
            }
            set
            {
                _poolingInternal = value;
            }
        }

        /// <summary>
        /// Adds "Replication=True;" only when true.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Replication"),
        System.ComponentModel.Description("Used by Sql Server in Replication."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool Replication
        {
            get
            {
                return _replication;
            }
            set
            {
                _replication = value;
            }
        }

        /// <summary>
        /// Adds "Encrypt=True;" only when true. GetConnectionString checks it separately from
        /// TrustServerCertificate, so either key can be written without the other.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Security"),
        System.ComponentModel.Description("When true, SQL Server uses SSL encryption for all data sent between client and server if the server has a certificate installed."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool Encrypt
        {
            get
            {
                return _encrypt;
            }
            set
            {
                _encrypt = value;
            }
        }

        /// <summary>
        /// Adds "Persist Security Info=True;" only when true. In the string this key comes after
        /// Integrated Security.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Security"),
        System.ComponentModel.Description("When false, security-sensitive information, such as password, is not returned as a part of the connection if the connection is open or has ever been in an open state."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool PersistSecurityInfo
        {
            get
            {
                return _persistSecurityInfo;
            }
            set
            {
                _persistSecurityInfo = value;
            }
        }

        /// <summary>
        /// Adds "TrustServerCertificate=True;", with no spaces in the key, only when true, whatever
        /// Encrypt holds.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Security"),
        System.ComponentModel.Description("When true (and encrypt=true), SQL Server uses SSL encryption for all data sent between client and server without validating server certificate."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool TrustServerCertificate
        {
            get
            {
                return _trustServerCertificate;
            }
            set
            {
                _trustServerCertificate = value;
            }
        }

        /// <summary>
        /// FileNameEditor gives the grid a file dialog for picking the path. The chosen text is
        /// written verbatim as "AttachDBFilename=&lt;path&gt;;" when it is non-blank.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Source"),
        System.ComponentModel.Description("The name of the primary file, including the full path name, of an attachable database."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false),
        System.ComponentModel.Editor(typeof(System.Windows.Forms.Design.FileNameEditor), typeof(System.Drawing.Design.UITypeEditor))]
        public string AttachDbFilename
        {
            get
            {
                return _attachDbFilename;
            }
            set
            {
                _attachDbFilename = value;
            }
        }

        /// <summary>
        /// Adds "Context Connection=True;" only when true. It is appended next to any Data Source,
        /// because GetConnectionString checks neither against the other.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Source"),
        System.ComponentModel.Description("When true, indicates the connection should be from Sql Server context. Available only when running in the Sql Server process."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool ContextConnection
        {
            get
            {
                return _contextConnection;
            }
            set
            {
                _contextConnection = value;
            }
        }

        /// <summary>
        /// Internal, so the property grid does not show it. It is written last but one, as "Data
        /// Source=...;".
        /// </summary>
        internal string DataSource1 { get => _dataSource; set => _dataSource = value; }

        /// <summary>
        /// The grid converts entries through DataSourceConverter. The resulting text is written
        /// verbatim as "Failover Partner=&lt;text&gt;;" when it is non-blank.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Source"),
        System.ComponentModel.Description("The name or network address of the instance of SQL Server that acts as a failover partner."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false),
        System.ComponentModel.TypeConverterAttribute(typeof(DataSourceConverter))]
        public string FailoverPartner
        {
            get
            {
                return _failoverPartner;
            }
            set
            {
                _failoverPartner = value;
            }
        }

        /// <summary>
        /// Internal and hidden from the grid. When it is not blank, it is the last key written.
        /// </summary>
        internal string InitialCatalog { get => _initialCatalog; set => _initialCatalog = value; }

        /// <summary>
        /// Adds "User Instance=True;" only when true.
        /// </summary>
        [System.ComponentModel.DefaultValue(false),
        System.ComponentModel.Category("Source"),
        System.ComponentModel.Description("Indicates whether the connection will be re-directed to connect to an instance of SQL Server running under the user's account."),
        System.ComponentModel.Bindable(false), System.ComponentModel.Browsable(true),
        System.ComponentModel.DesignOnly(false), System.ComponentModel.ReadOnly(false)]
        public bool UserInstance
        {
            get
            {
                return _userInstance;
            }
            set
            {
                _userInstance = value;
            }
        }

        /// <summary>Builds the connection Sql Server ConnectionString</summary>
        /// <returns>ConnectionString</returns>
        public string GetConnectionString()
        {
            // The string is rebuilt from scratch on every call, and the stored field is
            // overwritten each time. Keys are appended in a fixed order, each ending with ';', and
            // values are inserted as they stand, except that password and user ID are quoted when needed.
            _connectionString = string.Empty;
            if (_multipleActiveResultSets)
            {
                _connectionString += "MultipleActiveResultSets=True;";
            }
            // A null, empty or whitespace value skips the switch entirely.
            if (!string.IsNullOrWhiteSpace(_networkLibrary))
            {
                // No default branch exists, so a value outside these four cases adds nothing and
                // raises no error.
                switch (_networkLibrary)
                {
                    case "dbnmpntw":
                        _connectionString += "Network Library=DBNMPNTW;";
                        break;
                    case "dbmssocn":
                        _connectionString += "Network Library=DBMSSOCN;";
                        break;
                    case "dbnetlpc":
                        _connectionString += "Network Library=DBNETLPC;";
                        break;
                    case "dbmsrpcn":
                        _connectionString += "Network Library=DBMSRPCN;";
                        break;
                }
            }
            // 8192 is the value treated as the default here.
            if (_packetSize != 8192)
            {
                _connectionString += string.Format("Packet Size={0};", _packetSize);
            }
            if (!string.IsNullOrWhiteSpace(_transactionBinding))
            {
                switch (_transactionBinding)
                {
                    case "Implicit Unbind":
                        _connectionString += "Transaction Binding=Implicit Unbind;";
                        break;
                    case "Explicit Unbind":
                        _connectionString += "Transaction Binding=Explicit Unbind;";
                        break;
                }
            }
            if (!string.IsNullOrWhiteSpace(_typeSystemVersion))
            {
                switch (_typeSystemVersion)
                {
                    case "Latest":
                        _connectionString += "Type System Version=Latest;";
                        break;
                    case "SQL Server 2005":
                        _connectionString += "Type System Version=SQL Server 2005;";
                        break;
                    case "SQL Server 2000":
                        _connectionString += "Type System Version=SQL Server 2000;";
                        break;
                }
            }
            // On a fresh instance this is the first key written, because every earlier check fails
            // with the initial values. For that to happen, SqlHelper.ExecutableName must have
            // supplied non-blank text.
            if (!string.IsNullOrWhiteSpace(_applicationName))
            {
                _connectionString += string.Format("Application Name={0};", _applicationName);
            }
            if (!string.IsNullOrWhiteSpace(_workstationId))
            {
                _connectionString += string.Format("Workstation ID={0};", _workstationId);
            }
            if (_asynchronousProcessing)
            {
                _connectionString += "Asynchronous Processing=True;";
            }
            // Example: a fresh instance has 60, so it yields "Connect Timeout=60;". Setting 15
            // omits the key.
            if (_connectTimeout != 15)
            {
                _connectionString += string.Format("Connect Timeout={0};", _connectTimeout);
            }
            if (!string.IsNullOrWhiteSpace(_currentLanguage))
            {
                _connectionString += string.Format("Current Language={0};", _currentLanguage);
            }
            // Password and user ID are appended only when integrated security is off and the value
            // is not blank. The password is written before the user ID.
            if (!string.IsNullOrWhiteSpace(_password) && !_integratedSecurity)
            {
                _connectionString += KeyValue("Password", _password);
            }
            if (!string.IsNullOrWhiteSpace(_userId) && !_integratedSecurity)
            {
                // With integrated security off and both fields set, for example password p and
                // user ID sa, the string gets "Password=p;User ID=sa;" at this point and no
                // Integrated Security key later.
                _connectionString += KeyValue("User ID", _userId);
            }
            // Enlist and Pooling use negative tests because their fields start true, so their keys
            // appear only after being switched off.
            if (!_enlistInternal)
            {
                _connectionString += "Enlist=False;";
            }
            if (_loadBalanceTimeout != 0)
            {
                _connectionString += string.Format("Load Balance Timeout={0};", _loadBalanceTimeout);
            }
            // Max Pool Size is written from _minPoolSize and Min Pool Size from _maxPoolSize, the
            // same fields their properties set. A fresh instance writes neither, because they
            // start at 100 and zero.
            if (_minPoolSize != 100)
            {
                _connectionString += string.Format("Max Pool Size={0};", _minPoolSize);
            }
            if (_maxPoolSize != 0)
            {
                _connectionString += string.Format("Min Pool Size={0};", _maxPoolSize);
            }
            if (!_poolingInternal)
            {
                _connectionString += "Pooling=False;";
            }
            if (_replication)
            {
                _connectionString += "Replication=True;";
            }
            if (_encrypt)
            {
                _connectionString += "Encrypt=True;";
            }
            // SSPI is appended whenever integrated security is on, regardless of the user ID or
            // password fields.
            if (_integratedSecurity)
            {
                _connectionString += "Integrated Security=SSPI;";
            }
            if (_persistSecurityInfo)
            {
                _connectionString += "Persist Security Info=True;";
            }
            if (_trustServerCertificate)
            {
                _connectionString += "TrustServerCertificate=True;";
            }
            if (!string.IsNullOrWhiteSpace(_attachDbFilename))
            {
                _connectionString += string.Format("AttachDBFilename={0};", _attachDbFilename);
            }
            if (_contextConnection)
            {
                _connectionString += "Context Connection=True;";
            }
            if (!string.IsNullOrWhiteSpace(_failoverPartner))
            {
                _connectionString += string.Format("Failover Partner={0};", _failoverPartner);
            }
            if (_userInstance)
            {
                _connectionString += "User Instance=True;";
            }
            // Example: a fresh instance with DataSource1 = "srv" yields "Application
            // Name=<exe>;Connect Timeout=60;Integrated Security=SSPI;Data Source=srv;".
            if (!string.IsNullOrWhiteSpace(_dataSource))
            {
                _connectionString += string.Format("Data Source={0};", _dataSource);
            }
            if (!string.IsNullOrWhiteSpace(_initialCatalog))
            {
                _connectionString += string.Format("Initial Catalog={0};", _initialCatalog);
            }
            // Every pair ends in ';', so a non-empty result always ends with ';'. An empty string
            // comes back only when every check fails, for example after clearing the application
            // name, setting Connect Timeout to 15 and turning integrated security off with nothing
            // else changed.
            return _connectionString;
        }

        /// <summary>
        /// Formats one credential pair with DbConnectionStringBuilder.AppendKeyValuePair, which
        /// quotes the value when it contains characters such as ';' or quote marks, so a password
        /// a;b becomes Password="a;b". The new StringBuilder holds only this pair, and the ';'
        /// appended here ends it like every other key.
        /// </summary>
        private static string KeyValue(string keyword, string value)
        {
            System.Text.StringBuilder pair = new System.Text.StringBuilder();
            System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(pair, keyword, value);
            return pair.Append(';').ToString();
        }
    }
}
