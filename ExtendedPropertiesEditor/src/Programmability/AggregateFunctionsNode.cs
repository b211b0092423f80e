using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    /// <summary>
    /// Folder listing the database's user-defined aggregates, under the heading "Aggregate
    /// Functions".
    /// </summary>
    public class AggregateFunctionsNode : SmoTreeNode, IExpandable
    {
        private readonly Database database;

        public AggregateFunctionsNode(Database database)
            : base(true, false, null, "Aggregate Functions")
        {
            this.database = database;
        }

        public void DynamicExpand()
        {
            new Thread(Expand).Start();
        }

        private void Expand()
        {
            // An SMO error here is caught, logged and the tree is enabled again.
            lock (ExtendedProperties.Sync)
            {
                try
                {
                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));
                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Clear()));
                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));

                if (database == null)
                    return;

                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).DisableTree()));

                // The user-defined aggregates are their own collection, not a function type.
                foreach (var aggregate in database.UserDefinedAggregates.Cast<UserDefinedAggregate>())
                {
                    // Local copy so each Invoke adds the aggregate from its own iteration.
                    var currentAggregate = aggregate;
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new SmoTreeNode(false, true, currentAggregate.Urn, currentAggregate.Schema + "." + currentAggregate.Name))));
                }

                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                }
                catch (Exception ex)
                {
                    ExceptionHandler.Handle(ex);
                    ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => ((EditorForm)ExtendedProperties.mainForm).EnableTree()));
                }
            }
        }
    }
}
