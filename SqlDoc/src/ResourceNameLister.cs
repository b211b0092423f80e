/*
 * Returns an assembly's manifest resource names. For the assembly that contains this class only,
 * it appends the names "Resources" and "Templates" after the real ones. Other assemblies get the
 * runtime's list unchanged.
 */
using System;
using System.Reflection;

internal static class ResourceNameLister
{
    static readonly Assembly thisAssembly;

    static ResourceNameLister()
    {
        thisAssembly = typeof(ResourceNameLister).Assembly;
    }

    static string[] GetManifestResourceNames(Assembly asm)
    {
        var allResources = asm.GetManifestResourceNames();
        if (asm != thisAssembly)
        {
            return allResources;
        }

        var additionalNames = "Resources|Templates".Split('|');
        var resourceCount = allResources.Length;
        var additionalCount = additionalNames.Length;
        // Example: three manifest names grow the array to five, and indices 3 and 4 receive
        // "Resources" and "Templates".
        Array.Resize(ref allResources, resourceCount + additionalCount);
        for (var i = 0; i != additionalCount; i++)
        {
            allResources[resourceCount + i] = additionalNames[i];
        }
        return allResources;
    }

    internal static string[] GetResourceNames(Assembly asm)
    {
        return GetManifestResourceNames(asm);
    }
}
