/*
 * Leaf node for one partition function: the base receives its Urn and name, and IconIndex.gif is
 * used as the normal and selected image.
 */
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Storage
{
	public class PartitionFunctionNode : SmoTreeNode
	{
		public PartitionFunctionNode(NamedSmoObject partitionFunction)
			: base(false, true, partitionFunction.Urn, partitionFunction.Name)
		{
			ImageKey = SelectedImageKey = SelectedImageKey = "IconIndex.gif";
		}
	}
}
