/*
 * Leaf node for one database user, carrying the user's Urn and name and a user icon.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
	public class UserNode : SmoTreeNode {
        public UserNode(NamedSmoObject user) : base(false, true, user.Urn, user.Name) {
            ImageKey = "user.png";
            SelectedImageKey = "user.png";
		}
	}
}
