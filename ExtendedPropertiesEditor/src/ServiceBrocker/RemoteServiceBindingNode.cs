/*
 * Tree node for one remote service binding, built from the SMO object's Urn and Name, that uses
 * the ServiceBrokerRemoteServiceBinding image for the normal and selected states.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker
{
    public class RemoteServiceBindingNode : SmoTreeNode
    {
        public RemoteServiceBindingNode(NamedSmoObject binding)
            : base(false, true, binding.Urn, binding.Name)
        {
            this.ImageKey = this.SelectedImageKey = this.SelectedImageKey = "ServiceBrokerRemoteServiceBinding";
        }
    }

}
