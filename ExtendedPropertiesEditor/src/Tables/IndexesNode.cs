/*
 * Fills an Indexes group with one IndexNode per index of a table or view, on a background thread
 * that holds the shared expansion lock.
 */
using System.Threading;
using System;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class IndexesNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Typed as TableViewBase so that both TableNode and ViewNode can pass their object.
        /// </summary>
        private readonly TableViewBase _tableView;

        public IndexesNode(TableViewBase tableview)
            : base(true, false, null, "Indexes")
        {
            _tableView = tableview;
        }

        #region IExpandable Members

        public void DynamicExpand()
        {
            var dynamicExpandThread = new Thread(() =>
                {
                    lock (ExtendedProperties.lockObj)
                        try
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));

                            // Invoke waits until the main form has run each delegate, so each node
                            // is built from the current index before the loop moves on. An
                            // exception inside the delegate comes back here and is logged.
                            foreach (Index index in _tableView.Indexes)
                                ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Add(new IndexNode(index))));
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
