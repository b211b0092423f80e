/*
 * Leaf node for one schema, carrying the schema's Urn and name and shown with a table icon.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Security {
	public class SchemaNode : SmoTreeNode {
        public SchemaNode(NamedSmoObject schema) : base(false, true, schema.Urn, schema.Name) {
            ImageKey = "database_table.png";
            SelectedImageKey = "database_table.png";
		}
	}
}
