/*
 * Groups a database's functions under three category nodes created on expansion. DynamicExpand
 * runs on a new thread holding ExtendedProperties.DbLock and clears the node's children. It then
 * adds table-valued, scalar-valued and aggregate category nodes in that order, each built from the
 * same Database, and none of them reads the server here. Every tree change is made through
 * mainForm.Invoke, which runs it on the UI thread and blocks until it is done.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class FunctionsNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Passed unchanged to each category node; null leaves this node with no children.
        /// </summary>
        private readonly Database _database;

        public FunctionsNode(Database database) : base(true, false, null, "Sf56ns23ns3dac3")
        {
            _database = database;
        }

        public void DynamicExpand()
        {
            // The thread is started and not awaited, so DynamicExpand returns before any child
            // exists.
            new Thread(delegate()
            {
                // Serializes with other code holding DbLock, so an expansion waits while that lock
                // is held elsewhere.
                lock (ExtendedProperties.DbLock)
                {
                    try
                    {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               DisableTree()));
                        // Clearing first stops repeated expansion from stacking extra sets of the
                        // three categories.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               EnableTree()));
                        // EnableTree has already run, so returning here leaves the tree enabled.
                        if (_database == null)
                            return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               DisableTree()));
                        // Each category is added in its own Invoke call; after a normal run the
                        // node has exactly three children.
                        ExtendedProperties.mainForm.Invoke(
                            (MethodInvoker)(() => Nodes.Add(new TableValuedFunctionsNode(_database))));
                        ExtendedProperties.mainForm.Invoke(
                            (MethodInvoker)(() => Nodes.Add(new ScalarValuedFunctionsNode(_database))));
                        ExtendedProperties.mainForm.Invoke(
                            (MethodInvoker)(() => Nodes.Add(new AggregateFunctionsNode(_database))));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               EnableTree()));
                    }
                    catch (Exception exception)
                    {
                        // Exceptions are logged, and the tree is enabled again if one is thrown
                        // after DisableTree.
                        exception.LogException();
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
                }
            }).Start();
        }
    }
}
