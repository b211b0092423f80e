/*
 * Tree node for one Service Broker route, built from its Urn and Name, that shows the
 * ServiceBrokerRoute image when normal or selected.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class RouteNode : SmoTreeNode
    {
        public RouteNode(NamedSmoObject route)
            : base(false, true, route.Urn, route.Name)
        {
            this.ImageKey = this.SelectedImageKey = this.SelectedImageKey = "ServiceBrokerRoute";
        }
    }

}
