/*
 * Lists a database's user tables as TableNode children when the Tables node expands. The work runs
 * on a new thread under the shared expansion lock. The tree is disabled while the old children are
 * cleared, disabled again while the tables are added, and then enabled. DynamicExpand returns as
 * soon as the thread starts, so the children appear later.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class TablesNode : SmoTreeNode, IExpandable
    {
        private readonly Database _database;

        public TablesNode(Database database)
            : base(true, false, null, "Tables")
        {
            _database = database;
        }

        #region IExpandable Members

        public void DynamicExpand()
        {
            var dynamicExpandThread = new Thread(() =>
            {
                lock (ExtendedProperties.lockObj)
                    try
                    {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));

                        // A null database leaves the group empty, and the tree has already been
                        // enabled by the call above.
                        if (_database == null) return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).DisableTree()));

                        // Tables with IsSystemObject set are skipped, so every TableNode added
                        // here shows its plain name.
                        foreach (var table in _database.Tables.Cast<Table>().Where(a => !a.IsSystemObject))
                            ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new TableNode(table))));

                        // Reached only when every table was added; otherwise the catch block
                        // enables the tree.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
                    catch (Exception ex)
                    {
                        // An exception thrown during the loop skips the EnableTree call above, so
                        // the tree is enabled again here.
                        ErrorLogger.WriteLog(ex);
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
            });

            dynamicExpandThread.Start();
        }

        #endregion
    }
}
