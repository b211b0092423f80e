/*
 * Leaf node for one Service Broker message type, carrying its Urn and name and shown with the same
 * lightning icon as contracts.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.ServiceBrocker {
    public class MessageTypeNode : SmoTreeNode
    {
        #region Constructors (1) 

        public MessageTypeNode(NamedSmoObject messageType) : base(false, true, messageType.Urn, messageType.Name) {
            ImageKey = SelectedImageKey = SelectedImageKey = "lightning_go.png";
        }

        #endregion Constructors 
    }
}
