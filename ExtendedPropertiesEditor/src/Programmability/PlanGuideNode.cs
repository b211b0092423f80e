/*
 * Leaf tree node for one plan guide; its Urn and Name go to the base node, and one image key
 * serves the plain, selected and state images.
 */
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Programmability
{
    public class PlanGuideNode : SmoTreeNode
    {
        public PlanGuideNode(NamedSmoObject planGuide) : base(false, true, planGuide.Urn, planGuide.Name)
        {
            ImageKey = "Plaasfgergn6Guidem634sfd78Node32534654";
            SelectedImageKey = "Plaasfgergn6Guidem634sfd78Node32534654";
            StateImageKey = "Plaasfgergn6Guidem634sfd78Node32534654";
        }
    }
}
