/*
 * Leaf tree node for one database DDL trigger; it takes the trigger's Urn and Name and shows one
 * image key whether the node is plain, selected or in a state.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class DatabaseTriggerNode : SmoTreeNode
    {
        public DatabaseTriggerNode(NamedSmoObject databaseDdlTrigger)
            : base(false, true, databaseDdlTrigger.Urn, databaseDdlTrigger.Name)
        {
            ImageKey = "Data234651314ggTrigg235667668er";
            SelectedImageKey = "Data234651314ggTrigg235667668er";
            StateImageKey = "Data234651314ggTrigg235667668er";
        }
    }
}
