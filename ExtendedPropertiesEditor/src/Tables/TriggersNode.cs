/*
 * Fills a Triggers group with one TriggerNode per trigger of a table or view, on a background
 * thread under the shared expansion lock. The tree stays disabled from the clear until all
 * triggers are added, and the finally block enables it again on both success and failure.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class TriggersNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// TableViewBase lets TableNode and ViewNode both supply the object whose Triggers are
        /// listed.
        /// </summary>
        private readonly TableViewBase _table;

        public TriggersNode(TableViewBase table)
            : base(true, false, null, "Triggers")
        {
            _table = table;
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

                        // Invoke blocks until the main form has added each node, so every
                        // TriggerNode is built from the current trigger.
                        foreach (Trigger trigger in _table.Triggers)
                            ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new TriggerNode(trigger))));

                    }
                    catch (Exception ex)
                    {
                        ErrorLogger.WriteLog(ex);
                    }
                    finally
                    {
                        // EnableTree is reached whether or not an error was logged.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
                });

            dynamicExpandThread.Start();
        }

        #endregion
    }
}
