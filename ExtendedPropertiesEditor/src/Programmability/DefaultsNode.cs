/*
 * Populates a node with the database's defaults when it is expanded. The work runs on a new thread
 * under ExtendedProperties.DbLock, which enumerates _database.Defaults and pushes each DefaultNode
 * into the tree through synchronous mainForm.Invoke calls. Children are cleared before anything
 * else, and the tree is disabled during both the clear and the fill. The re-enable in the catch
 * sits in its own try, so an error there is logged as well.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class DefaultsNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Null is allowed; expansion then stops after clearing, leaving no children.
        /// </summary>
        private readonly Database _database;

        public DefaultsNode(Database database) : base(true, false, null, "DefaultVFDS")
        {
            _database = database;
        }

        public void DynamicExpand()
        {
            new Thread(delegate()
            {
                lock (ExtendedProperties.DbLock)
                {
                    try
                    {
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               DisableTree()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               EnableTree()));
                        // By this point the tree has been re-enabled, so returning here does not
                        // leave it disabled.
                        if (_database == null)
                            return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               DisableTree()));
                        // Enumeration happens on the worker thread; an empty collection skips the
                        // loop, and the tree is simply re-enabled below.
                        foreach (Default @default in _database.Defaults)
                        {
                            // Each iteration's copy is the variable the lambda captures, so each
                            // added node gets its own default.
                            var @default1 = @default;
                            ExtendedProperties.mainForm.Invoke(
                                (MethodInvoker)
                                (() => Nodes.Add(new DefaultNode(@default1))));
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                           ((EditorForm)
                                                                            ExtendedProperties.mainForm).
                                                                               EnableTree()));
                    }
                    catch (Exception exception)
                    {
                        // Errors are logged, then the tree is re-enabled so it is not left disabled.
                        exception.LogException();
                        // An Invoke that throws here is caught too, so no exception escapes the
                        // thread's delegate.
                        try
                        {
                            ExtendedProperties.mainForm.Invoke((MethodInvoker)(() =>
                                                                               ((EditorForm)
                                                                                ExtendedProperties.mainForm).
                                                                                   EnableTree()));
                        }
                        catch (Exception enableException)
                        {
                            enableException.LogException();
                        }
                    }
                }
            }).Start();
        }
    }
}
