/*
 * A leaf node for one trigger, keyed by its Urn and labelled with its name, with the trigger icon
 * in every image state.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Tables
{
    public class TriggerNode : SmoTreeNode
    {
        public TriggerNode(NamedSmoObject trigger)
            : base(false, true, trigger.Urn, trigger.Name)
        {
            ImageKey = "trigger.ico";
            SelectedImageKey = "trigger.ico";
            StateImageKey = "trigger.ico";
        }
    }
}
