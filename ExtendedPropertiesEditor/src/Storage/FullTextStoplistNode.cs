/*
 * Leaf node for one full-text stoplist; it passes the stoplist's Urn and name to the base and uses
 * stop.gif as both images.
 */
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class FullTextStoplistNode : SmoTreeNode
	{
		public FullTextStoplistNode(NamedSmoObject fullTextStoplist)
			: base(false, true, fullTextStoplist.Urn, fullTextStoplist.Name)
		{
			ImageKey = SelectedImageKey = SelectedImageKey = "stop.gif";
		}
	}
}
