// Stand-in for Microsoft's HTML Help compiler, a Windows program not available here: this does not compile a real help file, it packs the pages into a zip archive named .chm.
using System.IO;
using System.IO.Compression;

namespace DocumenterChm
{
    /// <summary>
    /// Packs a documentation folder into one file: every file of the folder under its relative
    /// path, and the two files it is given, where they stand outside the folder, at the top.
    /// </summary>
    public class DocumenterChm
    {
        public void Document(DirectoryInfo folder, FileInfo output, FileInfo first, FileInfo second, string title)
        {
            if (output.Exists)
            {
                output.Delete();
            }
            string root = folder.FullName.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            using (ZipArchive archive = ZipFile.Open(output.FullName, ZipArchiveMode.Create))
            {
                foreach (FileInfo file in folder.GetFiles("*", SearchOption.AllDirectories))
                {
                    archive.CreateEntryFromFile(file.FullName, file.FullName.Substring(root.Length).Replace('\\', '/'));
                }
                foreach (FileInfo file in new[] { first, second })
                {
                    if (file.Exists && !file.FullName.StartsWith(root))
                    {
                        archive.CreateEntryFromFile(file.FullName, file.Name);
                    }
                }
            }
        }
    }
}
