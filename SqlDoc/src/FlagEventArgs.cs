using System;

/// <summary>
/// Event data carrying a single flag.
/// </summary>
public sealed class FlagEventArgs : EventArgs {
    /// <summary>
    /// The flag is false until SetFlag is called. The raiser can read what its handlers set once
    /// they have run.
    /// </summary>
    private bool flag;
    
    /// <summary>
    /// Initializes a new instance of <see cref="FlagEventArgs"/>.
    /// </summary>
    public FlagEventArgs() {
    }

    /// <summary>
    /// Returns the flag.
    /// </summary>
    public bool GetFlag() {
        return flag;
    }

    /// <summary>
    /// Sets the flag.
    /// </summary>
    public void SetFlag(bool value) {
        flag = value;
    }
}
