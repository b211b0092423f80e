/*
 * Fills a Service Broker message types folder in the editor tree with one node per user-defined
 * message type of a database. DynamicExpand starts a worker thread so that the SMO enumeration
 * runs off the UI thread. Every change to Nodes and to the tree's enabled state is marshalled to
 * the main form with Invoke. Expansions that lock the shared
 * ExtendedProperties.objectDynamicExpand run one at a time.
 */
using System;
using System.Linq;

using System.Windows.Forms;
using System.Threading;
using Microsoft.SqlServer.Management.Smo;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo.Broker;
using ExtendedPropertiesEditor;
using ExtendedPropertiesEditor.ServerNodes.Databases;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class MessageTypesNode : SmoTreeNode, IExpandable
    {
        /// <summary>
        /// May be null; an expansion then only clears the folder and leaves it empty.
        /// </summary>
        private readonly Database database;

        public MessageTypesNode(Database database)
            : base(true, false, null, "Message Types")
        {
            this.database = database;
        }

        #region Члены IExpandable

        public void DynamicExpand()
        {
            // A new thread is started for each call, so the caller returns at once and the folder
            // fills later.
            var thread = new Thread(DynamicExpandImplementation);

            thread.Start();
        }

        private void DynamicExpandImplementation()
        {
            lock (ExtendedProperties.objectDynamicExpand)
            {
                try
                {
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));
                    
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                    {
                        // Clearing first makes a repeated expansion rebuild the children instead
                        // of appending duplicates.
                        this.Nodes.Clear();
                    }));

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));

                    if (this.database == null)
                        return;

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).DisableTree(); }));

                    // The enumeration and the IsSystemObject filter run on the worker thread. Each
                    // Invoke blocks until the UI thread has added the node, so nodes appear in
                    // collection order and the delegate sees this iteration's item.
                    foreach (MessageType item in (from MessageType a in this.database.ServiceBroker.MessageTypes where !a.IsSystemObject select a))
                    {
                        ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate
                        {
                            this.Nodes.Add(new MessageTypeNode(item));
                        }));
                    }

                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
                catch (Exception ex)
                {
                    // If an exception is thrown after DisableTree, the EnableTree call below it is
                    // skipped, so the tree is re-enabled here.
                    ExtendedPropertiesEditor.Classes.MyException.WriteException(ex);
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(delegate { ((EditorForm)ExtendedProperties.mainForm).EnableTree(); }));
                }
            }
        }
        #endregion
    }
}
