/// <summary>
/// AppException for assembly resolving, taking its fixed message from StringLookup.ix.
/// </summary>
public sealed class AssemblyResolveException : AppException {
    public AssemblyResolveException()
        : base(StringLookup.ix(-593779305)) {
    }
}
