/*
 * Leaf node for one role, carrying the role's Urn and name and a fixed bullet icon.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
	public class RoleNode : SmoTreeNode {
        public RoleNode(NamedSmoObject role) : base(false, true, role.Urn, role.Name) {
            ImageKey = "bullet_go.png";
            SelectedImageKey = "bullet_go.png";
		}
	}
}
