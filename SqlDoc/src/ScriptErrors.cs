/// <summary>
/// Defines four sealed AppException types, one per script kind, and each passes a fixed message to
/// the base constructor. ConditionalScript chooses between two messages from its flag, so true
/// gives "Conditional script (true)".
/// </summary>
public sealed class StoredProcedureScript : AppException
{
    public StoredProcedureScript()
        : base("Stored procedure script")
    {
    }
}

public sealed class ViewScript : AppException
{
    public ViewScript()
        : base("View script")
    {
    }
}

public sealed class ConditionalScript : AppException
{
    public ConditionalScript(bool condition)
        : base(condition ? "Conditional script (true)" : "Conditional script (false)")
    {
    }
}

public sealed class DefaultScript : AppException
{
    public DefaultScript()
        : base("Default script")
    {
    }
}
