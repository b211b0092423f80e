/*
 * Lists a database's DDL triggers as child nodes when the node is expanded. DynamicExpand hands
 * the work to a new thread that holds ExtendedProperties.DbLock throughout. That thread reads
 * _database.Triggers and marshals every tree change to the main form's thread with Invoke, which
 * blocks until the UI thread has run it. The tree is disabled around the clear and again around
 * the fill, and re-enabled between them and on failure.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class DatabaseTriggersNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Database whose Triggers collection is read; null yields an empty child list.
        /// </summary>
        private readonly Database _database;

        public DatabaseTriggersNode(Database database) : base(true, false, null, "Database Triggersagsjhg563546")
        {
            _database = database;
        }

        public void DynamicExpand()
        {
            new Thread(delegate()
            {
                // Holding the shared lock for the whole expansion keeps two expansions, or any
                // other code taking DbLock, from working at the same time.
                lock (ExtendedProperties.DbLock)
                {
                    try
                    {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    DisableTree()));
                        // Old children are removed first so that a second expansion rebuilds the
                        // list instead of adding duplicates.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                        if (_database == null)
                            return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    DisableTree()));
                        // Each trigger becomes one child, in collection order; two triggers mean
                        // two Invoke calls between the Disable and Enable pair.
                        foreach (DatabaseDdlTrigger trigger in _database.Triggers)
                        {
                            // Copied so that each queued lambda captures its own trigger variable.
                            var databaseTrigger = trigger;
                            ExtendedProperties.mainForm.Invoke(
                                (MethodInvoker)
                                (() => Nodes.Add(new DatabaseTriggerNode(databaseTrigger))));
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                    }
                    catch (Exception exception)
                    {
                        // Failures are logged; a throw mid-loop leaves a partial list, and the
                        // tree is enabled again.
                        exception.LogException();
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
                }
            }).Start();
        }
    }
}
