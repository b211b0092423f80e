/*
 * Leaf node for one XML schema collection. It keeps the SMO object, passes its Urn and a
 * Schema.Name string, such as dbo.Orders, to the base, and uses the XmlSchemaCollection icon.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability {
	public class XmlSchemaCollectionNode: SmoTreeNode {
		private readonly XmlSchemaCollection collection;
		
		public XmlSchemaCollectionNode(XmlSchemaCollection xmlSchemaCollection)
			: base(false, true, xmlSchemaCollection.Urn, xmlSchemaCollection.Schema + "." + xmlSchemaCollection.Name) {
			collection = xmlSchemaCollection;
			ImageKey = "XmlSchemaCollection.ico";
			SelectedImageKey = "XmlSchemaCollection.ico";
			StateImageKey = "XmlSchemaCollection.ico";
		}
	}
}
