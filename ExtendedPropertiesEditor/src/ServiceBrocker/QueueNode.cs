/*
 * Tree node for one Service Broker queue, built from its Urn and Name, that shows the
 * ServiceBrokerQueue image when normal or selected.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class QueueNode : SmoTreeNode
    {
        public QueueNode(NamedSmoObject queue)
            : base(false, true, queue.Urn, queue.Name)
        {
            this.ImageKey = this.SelectedImageKey = this.SelectedImageKey = "ServiceBrokerQueue";
        }
    }

}
