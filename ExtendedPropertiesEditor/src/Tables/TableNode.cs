/*
 * A tree node for one table that, on expansion, replaces its children with five group nodes:
 * Columns, Keys, Constraints, Triggers and Indexes. Each group loads its own contents later
 * through its own DynamicExpand, and this node only passes the same Table to each of them. The
 * work runs on a new thread under the shared expansion lock, and every tree change is marshalled
 * to the main form.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class TableNode : SmoTreeNode, IExpandable
    {
        private readonly Table _table;

        public TableNode(Table table)
            : base(true, true, table.Urn, table.IsSystemObject ? table.Schema + "." + table.Name : table.Name)
        {
            _table = table;
            ImageKey = "table.ico";
            SelectedImageKey = "table.ico";
            StateImageKey = "table.ico";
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

                        // With no table, the node stays empty after the clear, and the lock is
                        // released as the lambda returns.
                        if (_table == null) return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new ColumnsNode(_table))));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new KeysNode(_table))));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new ConstraintsNode(_table))));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new TriggersNode(_table))));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new IndexesNode(_table))));
                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.WriteLog(ex);
                    }
            });

            dynamicExpandThread.Start();
        }

        #endregion
    }
}
