/*
 * Leaf node for one Service Broker contract, carrying its Urn and name and shown with a lightning
 * icon.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker {
	public class ContractNode : SmoTreeNode {
        public ContractNode(NamedSmoObject contract) : base(false, true, contract.Urn, contract.Name) {
            ImageKey = SelectedImageKey = SelectedImageKey = "lightning_go.png";
		}
	}
}
