/*
 * Lists a table's check constraints and column default constraints as child nodes, filled on a
 * background thread when the node expands. The SMO collections are read on that thread, while each
 * change to Nodes, including building the ConstraintNode, runs on the main form through Invoke.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ErrorLibrary;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class ConstraintsNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// The table whose Checks and column defaults are read again on each expansion.
        /// </summary>
        private readonly Table _table;

        public ConstraintsNode(Table table)
            : base(true, false, null, "Constraints")
        {
            _table = table;
        }

        #region IExpandable Members

        public void DynamicExpand()
        {
            var dynamicExpandThread = new Thread(() =>
                {
                    // Every expanding node here takes this same lock, so their expansions run one
                    // after another.
                    lock (ExtendedProperties.lockObj)
                        try
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));

                            foreach (var check in _table.Checks)
                                ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Add(new ConstraintNode((Check) check))));

                            // Only columns whose DefaultConstraint is set add a node, and these
                            // come after all the checks.
                            foreach (
                                var column in
                                    _table.Columns.Cast<Column>().Where(column => column.DefaultConstraint != null))
                                ExtendedProperties.mainForm.Invoke(
                                    (MethodInvoker) (() => Nodes.Add(new ConstraintNode(column.DefaultConstraint))));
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
