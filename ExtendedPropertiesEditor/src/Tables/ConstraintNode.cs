/*
 * Leaf node for one constraint; it passes the constraint's Urn and name to the base and shows
 * constraint.bmp as its image, selected image and state image.
 */
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
	public class ConstraintNode : SmoTreeNode
	{
		public ConstraintNode(NamedSmoObject constraint)
			: base(false, true, constraint.Urn, constraint.Name)
		{
			ImageKey = "constraint.bmp";
			SelectedImageKey = "constraint.bmp";
			StateImageKey = "constraint.bmp";
		}
	}
}
