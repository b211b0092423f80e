/*
 * Leaf tree node for one SMO default object; its Urn and Name go to the base node, and a single
 * image key serves the plain, selected and state images.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class DefaultNode : SmoTreeNode
    {
        public DefaultNode(NamedSmoObject @default) : base(false, true, @default.Urn, @default.Name)
        {
            ImageKey = "Data4657mVmnu4569ltegf6ButtonfdvfRFV4";
            SelectedImageKey = "Data4657mVmnu4569ltegf6ButtonfdvfRFV4";
            StateImageKey = "Data4657mVmnu4569ltegf6ButtonfdvfRFV4";
        }
    }
}
