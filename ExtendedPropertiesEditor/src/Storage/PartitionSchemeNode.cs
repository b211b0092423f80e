/*
 * Leaf node for one partition scheme, built from its Urn and name and drawn with IconQuery.gif
 * when normal or selected.
 */
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class PartitionSchemeNode : SmoTreeNode
	{
		public PartitionSchemeNode(NamedSmoObject partitionScheme)
			: base(false, true, partitionScheme.Urn, partitionScheme.Name)
		{
			ImageKey = SelectedImageKey = SelectedImageKey = "IconQuery.gif";
		}
	}
}
