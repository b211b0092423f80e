using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

/// <summary>
/// Provides extensions methods for File System information objects.
/// </summary>
public static class Extensions {
    /// <summary>
    /// Copies all files of <paramref name="from"/> to <paramref name="to"/>.
    /// If folders exists, recursively creates same structure and copies files.
    /// </summary>
    public static void CopyDirectory(
        this DirectoryInfo from,
        DirectoryInfo to
    ) {
        // Create destination folder if it does not exist.
        if (!Directory.Exists(to.FullName))
            Directory.CreateDirectory(to.FullName);

        foreach (var file in from.GetFiles()) {
            // A failure on runtimeSettings.xml is skipped and the remaining files still copy. Any
            // other failure stops the whole copy.
            try {
                var destination = Path.Combine(to.ToString(), file.Name);
                // A read-only destination would make the overwrite fail, so its attributes are
                // reset first. Setting Normal also clears other attributes such as Hidden.
                if (File.Exists(destination) && (File.GetAttributes(destination) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly) {
                    File.SetAttributes(destination, FileAttributes.Normal);
                }
                file.CopyTo(Path.Combine(to.ToString(), file.Name), true);
            } catch (Exception e) {
                // Failures on runtimeSettings.xml are ignored.
                if (file.Name == "runtimeSettings.xml")
                    continue;
                else
                    throw e;
            }
        }

        foreach (var sub in from.GetDirectories()) {
            // CreateSubdirectory does nothing if the folder already exists, so copying into an
            // existing tree merges into it. Files with the same names are overwritten.
            var subDir = to.CreateSubdirectory(sub.Name);
            sub.CopyDirectory(subDir);
        }
    }
    
    /// <summary>
    /// Copies file <paramref name="file"/> from <paramref name="from"/> to <paramref name="to"/> folder.
    /// If folders exists, recursively creates same structure and copies files.
    /// </summary>
    public static void CopyNamedFile(
        this DirectoryInfo from,
        DirectoryInfo to,
        string file
    ) {
        // Create destination folder if it does not exist.
        if (!Directory.Exists(to.FullName))
            Directory.CreateDirectory(to.FullName);

        // Only the named file is taken from the top folder, but every subfolder is copied in full.
        // If the named file is missing, CopyTo throws before any subfolder is copied.
        var file_entry = new FileInfo(Path.Combine(from.FullName, file));
        var destination = Path.Combine(to.ToString(), file_entry.Name);
        if (File.Exists(destination) && (File.GetAttributes(destination) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly) {
            File.SetAttributes(destination, FileAttributes.Normal);
        }
        file_entry.CopyTo(Path.Combine(to.ToString(), file_entry.Name), true);

        foreach (var sub in from.GetDirectories()) {
            var subDir = to.CreateSubdirectory(sub.Name);
            sub.CopyDirectory(subDir);
        }
    }
    
    /// <summary>
    /// Returns whether the given directory does not contain any files.
    /// </summary>
    public static bool IsEmpty(this DirectoryInfo dir) {
        // A missing folder counts as empty. A folder holding only empty subfolders does not count
        // as empty.
        if (!Directory.Exists(dir.FullName)) return true;
        var subs = Directory.GetDirectories(dir.FullName);
        var files = Directory.GetFiles(dir.FullName);

        return subs.Length == 0 && files.Length == 0;
    }
    
    /// <summary>
    /// Discards all files of the given directory.
    /// </summary>
    public static void DeleteContents(this DirectoryInfo dir) {
        if (!Directory.Exists(dir.FullName)) return;

        var subs = Directory.GetDirectories(dir.FullName);
        var files = Directory.GetFiles(dir.FullName);

        // Each subfolder is emptied before Directory.Delete, which fails on a non-empty folder
        // when no recursive flag is given. The folder passed in is itself kept.
        foreach (var d in subs) {
            // Delete subdirectory.
            new DirectoryInfo(d).DeleteContents();
            
            try {
                Directory.Delete(d);
            } catch (Exception e) {
                throw e;
            }
        }

        foreach (var d in files) {
            try {
                // File.Delete fails on read-only files, so that attribute is cleared first.
                if ((File.GetAttributes(d) & FileAttributes.ReadOnly) == FileAttributes.ReadOnly) {
                    File.SetAttributes(d, FileAttributes.Normal);
                }
                File.Delete(d);
            } catch (Exception e) {
                throw e;
            }
        }
    }

    /// <summary>
    /// Applies the given action to each element of the given enumeration.
    /// </summary>
    public static void ForEach<T>(this IEnumerable<T> xs, Action<T> f) {
        // With a null action nothing is applied, but xs is still enumerated in full.
        foreach (var x in xs) if (f != null) f(x);
    }

    /// <summary>
    /// Returns the control associated to the given tree node.
    /// </summary>
    /// <param name="tree">The treeview with the passed node.</param>
    /// <param name="node">The node to which the associated control should be found.</param>
    /// <returns>The control associated to the given tree node.</returns>
    public static Control GetControlFromNode(
        this TreeView tree,
        TreeNode node
    ) {
        // This returns null when the Tag holds no Control. The tree argument is not used.
        return node.Tag as Control;
    }

    /// <summary>
    /// Concatenates all string trimming head and tail commas.
    /// </summary>
    /// <returns>A concatenated representation of the enumerable.</returns>
    public static string JoinWithComma(this IEnumerable<string> enumerable) {
        var sum = new System.Text.StringBuilder();

        foreach (string x in enumerable)
            sum.Append(String.Format("{0}, ", x));

        var result = sum.ToString();
        // Trim strips any run of commas and spaces from both ends, including ones belonging to the
        // items themselves. {"a","b"} gives "a, b", {"a","b,"} also gives "a, b", and an empty
        // input gives "".
        return result.Trim(',', ' ');
    }

    /// <summary>
    /// Removes duplicate entries according to the selected property value.
    /// </summary>
    /// <return>A read-only collection with distinct entries.</return>
    public static Dictionary<int, SqlDocQueries.ResultSet> DistinctByColumn(
        this Dictionary<int, SqlDocQueries.ResultSet> source,
        string property
    ) {
        // The result is a new dictionary, so source is left unchanged. Kept rows keep their
        // original keys.
        var dest = new Dictionary<int, SqlDocQueries.ResultSet>();

        foreach (var x in source) {
            var column = x.Value.GetColumnByName(property);
            // The first row with a given column value wins, in source enumeration order. A row
            // whose column lookup returns null is always kept. Each row is compared against every
            // row kept so far.
            var exists = column != null && dest.Any(
                p => p.Value.GetColumnByName(property) != null &&
                    p.Value.GetColumnByName(property).Value.Equals(
                    column.Value)
            );

            if (!exists)
                dest.Add(x.Key, x.Value);
        }

        return dest;
    }
}
