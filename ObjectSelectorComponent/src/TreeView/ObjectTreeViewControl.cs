/*
 * Hosts a checkbox ObjectTreeView, gives it the caller's image list when constructed, and forwards
 * tree initialization to it.
 */
using System.Windows.Forms;

namespace ObjectSelectorComponent.TreeView
{
    public partial class ObjectTreeViewControl : UserControl
    {
        public ObjectTreeViewControl(ImageList imageList)
        {
            InitializeComponent();
            // This must come after InitializeComponent, because that call creates tvObjects.
            this.tvObjects.ImageList = imageList;
        }

        public void InitilizeTree()
        {
            this.tvObjects.InitializeTree();
        }
    }
}
