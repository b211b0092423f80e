/*
 * Fills a tree node with one child per assembly in a database, loaded on demand. DynamicExpand
 * starts a worker thread that holds ExtendedProperties.DbLock for the whole run, so it never
 * overlaps other code taking that lock. That thread reads the SMO collection itself and sends
 * every change to the tree through mainForm.Invoke, which waits for the UI thread to finish each
 * one. Each expansion clears the old children first, so repeating it rebuilds the list rather than
 * appending to it.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class AssembliesNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Source of the assembly list; it may be null, in which case expansion only clears the
        /// children.
        /// </summary>
        private readonly Database _database;

        public AssembliesNode(Database database) : base(true, false, null, "Ass1em7­6­634586hgeh")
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
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    DisableTree()));
                        // Clearing runs before the null check, so a null database still leaves an
                        // empty, enabled node rather than stale children.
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

                        // Enumerating the collection here keeps the server round trip off the UI
                        // thread. With three assemblies this makes three synchronous Invoke calls,
                        // and an empty collection leaves the node with no children.
                        foreach (SqlAssembly assembly in _database.Assemblies)
                        {
                            // A fresh local per iteration gives each lambda its own captured
                            // assembly.
                            var sqlAssembly = assembly;
                            ExtendedProperties.mainForm.Invoke(
                                (MethodInvoker) (() => Nodes.Add(new AssemblyNode(sqlAssembly))));
                        }

                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                    }
                    catch (Exception exception)
                    {
                        // Exceptions are logged and swallowed; if one is thrown after DisableTree,
                        // the tree is enabled again here.
                        exception.LogException();
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => ((EditorForm) ExtendedProperties.mainForm).EnableTree()));
                    }
                }
            }).Start();
        }
    }
}
