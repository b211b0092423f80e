/*
 * A leaf node for one index, keyed by its Urn and labelled with its name, with the index icon in
 * every image state.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class IndexNode : SmoTreeNode
    {
        public IndexNode(NamedSmoObject index)
            : base(false, true, index.Urn, index.Name)
        {
            ImageKey = "index.ico";
            SelectedImageKey = "index.ico";
            StateImageKey = "index.ico";
        }
    }
}
