/*
 * Tree node for one Service Broker service, built from its Urn and Name, that uses the
 * ServiceBrokerService image for the normal and selected states.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class ServiceNode : SmoTreeNode
    {
        public ServiceNode(NamedSmoObject service)
            : base(false, true, service.Urn, service.Name)
        {
            this.ImageKey = this.SelectedImageKey = this.SelectedImageKey = "ServiceBrokerService";
        }
    }

}
