/// <summary>
/// AppException for assembly loading, taking its fixed message from StringLookup.ix.
/// </summary>
public sealed class AssemblyLoadException : AppException {
    public AssemblyLoadException()
        : base(StringLookup.ix(-593778926)) {
    }
}
