namespace ObjectSelectorComponent.SqlObjects
{
    using System.Collections.Generic;

    /// <summary>
    /// The folders of the server's own objects. Their selection keys are their texts in brackets,
    /// as "[Alerts]".
    /// </summary>
    public class ServerObjects
    {
        public SqlObjectNode ServerProperties { get; set; }
        public SqlObjectNode Alerts { get; set; }
        public SqlObjectNode BackupDevices { get; set; }
        public SqlObjectNode Credentials { get; set; }
        public SqlObjectNode Jobs { get; set; }
        public SqlObjectNode LinkedServers { get; set; }
        public SqlObjectNode Logins { get; set; }
        public SqlObjectNode Operators { get; set; }
        public SqlObjectNode ServerParameters { get; set; }
        public SqlObjectNode ServerRoles { get; set; }
        public SqlObjectNode ServerTriggers { get; set; }

        private IEnumerable<SqlObjectNode> Folders
        {
            get
            {
                return new[] { ServerProperties, Alerts, BackupDevices, Credentials, Jobs, LinkedServers, Logins, Operators, ServerParameters, ServerRoles, ServerTriggers };
            }
        }

        /// <summary>
        /// A ticked folder without loaded objects stands for all of them (no ids); otherwise its
        /// ticked objects are listed by id.
        /// </summary>
        internal Dictionary<string, List<string>> CollectCheckedObjects()
        {
            Dictionary<string, List<string>> selected = new Dictionary<string, List<string>>();
            foreach (SqlObjectNode folder in Folders)
            {
                if (folder == null || !folder.Checked)
                {
                    continue;
                }
                string key = "[" + folder.Text + "]";
                List<string> ids = null;
                if (folder.Nodes.Count > 0)
                {
                    ids = new List<string>();
                    foreach (SqlObjectNode node in folder.Nodes)
                    {
                        if (node.Checked && !string.IsNullOrEmpty(node.object_id))
                        {
                            ids.Add(node.object_id);
                        }
                    }
                }
                selected[key] = ids;
            }
            return selected;
        }

        internal bool RestoreCheckedObjects(Dictionary<string, List<string>> selected)
        {
            bool restored = false;
            foreach (SqlObjectNode folder in Folders)
            {
                List<string> ids;
                if (folder != null && selected.TryGetValue("[" + folder.Text + "]", out ids))
                {
                    folder.Checked = restored = true;
                    folder.RestoreChecked(ids);
                }
            }
            return restored;
        }
    }
}
