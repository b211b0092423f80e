namespace ObjectSelectorComponent.Project
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A project read from its file: the server and, per database, the selected ids by selection
    /// key.
    /// </summary>
    public class ProjectEventArgs : EventArgs
    {
        public string ServerName { get; set; }

        public Dictionary<string, Dictionary<string, List<string>>> SelectedObjectsTreeData { get; set; }
    }
}
