namespace ExtendedPropertiesEditor
{
    public partial class EditControl
    {
        /// <summary>
        /// The extended property the editor reads and writes: the object's description.
        /// </summary>
        private const string MY_SMO_NAME = "MS_Description";

        // The stored procedures that update and add the property of files, filegroups, queues and
        // user types (MyUpdateData, MyAddRecord). Neither the program nor SQL Server defines them.
        private const string MYSP = "MyUpdateData";
        private const string MYSP_ADD_RECORD = "MyAddRecord";

        // The level types, as sp_addextendedproperty names them, that those procedures receive.
        private const string OPTION_FILEGROUP = "FILEGROUP";
        private const string OPTION_SCHEMA = "SCHEMA";
        private const string LEVEL1_FILE = "LOGICAL FILE NAME";
        private const string LEVEL1_QUEUE = "QUEUE";
        private const string LEVEL1_TYPE = "TYPE";

        private const string FILESTREAM_FILEGROUP_NOT_SUPPORTED = "FILESTREAM filegroups cannot have a description.";
        private const string SMO_OBJECT_ACCESS_FAILED = "Unable to read the description of the object.";
        private const string SMO_OBJECT_CHANGE_FAILED = "Unable to save the description of the object.";
    }
}
