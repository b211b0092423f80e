/*
 * Leaf node for one broker priority, carrying its Urn and name, with no icon set here.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker {
	public class BrokerPriorityNode : SmoTreeNode {
        public BrokerPriorityNode(NamedSmoObject priority) : base(false, true, priority.Urn, priority.Name) {}
	}
}
