/*
 * Tree node for one filegroup that, when expanded, lists a FileNode for each data file in the
 * group. The work runs on a new thread under ExtendedProperties.Sync, with each tree change made
 * through the main form's Invoke; unlike the database nodes it does not disable the tree while it
 * works.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Microsoft.SqlServer.Management.Smo;

namespace ExtendedPropertiesEditor.ServerNodes.Databases.Files
{
    public class FileGroupNode : SmoTreeNode, IExpandable
    {
        private readonly FileGroup fileGroup;

        public FileGroupNode(FileGroup fileGroup)
            : base(true, true, fileGroup.Urn, fileGroup.Name)
        {
            this.fileGroup = fileGroup;
        }

        public void DynamicExpand()
        {
            new Thread(() =>
                {
                    lock (ExtendedProperties.Sync)
                    {
                        try
                        {
                            // Old children are removed first so repeated expansions do not
                            // duplicate the files.
                            ExtendedProperties.mainForm.Invoke(new MethodInvoker(Nodes.Clear));

                            if (fileGroup == null)
                                return;

                            foreach (DataFile dataFile in fileGroup.Files)
                            {
                                // Per-iteration copy so each Invoke adds the file from its own
                                // pass.
                                var df = dataFile;
                                ExtendedProperties.mainForm.Invoke(new MethodInvoker(() => Nodes.Add(new FileNode(df))));
                            }
                        }
                        catch (Exception exception)
                        {
                            ExceptionHandler.Handle(exception);
                        }
                    }
                }).Start();
        }


    }
}
