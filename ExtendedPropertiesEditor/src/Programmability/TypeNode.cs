/*
 * Leaf node for one user-defined type: it passes the SMO Urn and a Schema.Name string, such as
 * dbo.Phone, to the base and uses the Storage icon.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class TypeNode: SmoTreeNode {
		public TypeNode(ScriptSchemaObjectBase type)
			: base(false, true, type.Urn, type.Schema + "." + type.Name) {
			ImageKey = "Storage.ico";
			SelectedImageKey = "Storage.ico";
			StateImageKey = "Storage.ico";
		}
	}
}
