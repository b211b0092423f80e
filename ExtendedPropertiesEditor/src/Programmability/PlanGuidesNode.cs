/*
 * Loads a database's plan guides as child nodes on demand. DynamicExpand starts a thread that
 * holds ExtendedProperties.DbLock for the whole load and reads _database.PlanGuides on that
 * thread. It adds one PlanGuideNode per guide through mainForm.Invoke, which executes on the UI
 * thread and waits. Children are cleared first; the tree is disabled while clearing and while
 * filling, and enabled after each and on failure.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class PlanGuidesNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// Database whose PlanGuides collection is read; null ends expansion after the clear.
        /// </summary>
        private readonly Database _database;

        public PlanGuidesNode(Database database) : base(true, false, null, "©Plansgggertdsdssf_urgefdgneanguinsfdru2345643")
        {
            _database = database;
        }

        public void DynamicExpand()
        {
            // Started without waiting, so the caller returns at once and the children appear as
            // the thread adds them.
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
                        // Removing old children first keeps a repeated expansion from duplicating
                        // guides.
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() => Nodes.Clear()));
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                        // The tree was re-enabled just above, so this early exit leaves it usable
                        // and empty.
                        if (_database == null)
                            return;

                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    DisableTree()));
                        // For example, four plan guides produce four Invoke calls and four
                        // children, in collection order, while none leaves the node empty.
                        foreach (PlanGuide planGuide in _database.PlanGuides)
                        {
                            // Each lambda captures its own copy of the current guide.
                            var guide = planGuide;
                            ExtendedProperties.mainForm.Invoke(
                                (MethodInvoker) (() => Nodes.Add(new PlanGuideNode(guide))));
                        }
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                    }
                    catch (Exception exception)
                    {
                        // Errors are only logged; a throw mid-loop leaves a partial list and the
                        // tree is enabled again.
                        exception.LogException();
                        ExtendedProperties.mainForm.Invoke((MethodInvoker) (() =>
                                                                                ((EditorForm)
                                                                                 ExtendedProperties.mainForm).
                                                                                    EnableTree()));
                    }
                }
            }).Start();
        }
    }
}
