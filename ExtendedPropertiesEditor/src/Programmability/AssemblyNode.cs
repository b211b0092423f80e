/*
 * Leaf tree node for one SMO object, built from its Urn and Name, with the same image key for the
 * normal, selected and state images.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class AssemblyNode : SmoTreeNode
    {
        public AssemblyNode(NamedSmoObject assembly) : base(false, true, assembly.Urn, assembly.Name)
        {
            ImageKey = "Asse464554gbfbbdfmby";
            SelectedImageKey = "Asse464554gbfbbdfmby";
            StateImageKey = "Asse464554gbfbbdfmby";
        }
    }
}
