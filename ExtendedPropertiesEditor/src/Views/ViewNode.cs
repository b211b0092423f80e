/*
 * A tree node for one view that, on expansion, replaces its children with Columns, Triggers and
 * Indexes group nodes, the same groups a table gets except Keys and Constraints. It reuses the
 * group classes from the Tables namespace. Work runs on a new thread under the shared expansion
 * lock, and tree changes are marshalled to the main form by Invoke.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using ExtendedPropertiesEditor.ServerNodes.Databases.Tables;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Views
{
    public class ViewNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Fully qualified because System.Windows.Forms, also imported here, has its own View type.
        /// </summary>
        private readonly Microsoft.SqlServer.Management.Smo.View _view;

        public ViewNode(Microsoft.SqlServer.Management.Smo.View view)
            : base(true, true, view.Urn, view.IsSystemObject ? view.Schema + "." + view.Name : view.Name)
        {
            _view = view;
            ImageKey = "view.ico";
            SelectedImageKey = "view.ico";
            StateImageKey = "view.ico";
        }

        #region IExpandable Members

        public void DynamicExpand()
        {
            var dynamicExpandThread = new Thread(() =>
                {
                    lock (ExtendedProperties.lockObj)
                        try
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                            
                            // A null view leaves the node empty, and because the tree was enabled
                            // just above, the early return does not leave it disabled.
                            if (_view == null) return;

                            // The tree is disabled again for the three additions and enabled once
                            // they finish.
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));

                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new ColumnsNode(_view))));
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new TriggersNode(_view))));
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new IndexesNode(_view))));

                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                        }
                        catch (Exception ex)
                        {
                            // Errors are logged; if an Add fails, EnableTree above is skipped,
                            // so the tree is enabled again here.
                            ErrorLogger.WriteLog(ex);
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                        }
                });

            dynamicExpandThread.Start();
        }

        #endregion
    }
}
