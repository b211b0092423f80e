/*
 * Leaf node for one column, keyed by its Urn and name, using Menu Items.bmp as its image, selected
 * image and state image.
 */
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
	public class ColumnNode : SmoTreeNode
	{
		public ColumnNode(NamedSmoObject column)
			: base(false, true, column.Urn, column.Name)
		{
			ImageKey = "Menu Items.bmp";
			SelectedImageKey = "Menu Items.bmp";
			StateImageKey = "Menu Items.bmp";
		}
	}
}
