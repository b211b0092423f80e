using System;

/// <summary>
/// An <see cref="AppException"/> is thrown when an application error occurs.
/// </summary>
public class AppException : Exception {
    /// <summary>
    /// Initializes a new instance of <see cref="AppException"/>.
    /// </summary>
    /// <param name="message">A message explaining the cause of the error.</param>
    public AppException(string message)
        : base(message) {
    }
}
