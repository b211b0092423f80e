/*
 * Leaf node for one synonym, built from the object's Urn and name and shown with IconQuery.gif.
 */
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Synonyms
{
	public class SynonymNode : SmoTreeNode
	{
		public SynonymNode(NamedSmoObject key)
			: base(false, true, key.Urn, key.Name)
		{
			ImageKey = SelectedImageKey = SelectedImageKey = "IconQuery.gif";
		}
	}
}
