using System;

namespace ErrorLibrary
{
    /// <summary>
    /// An error of the documenter: a header saying where it happened and a message.
    /// </summary>
    public class SqlDocException : Exception
    {
        public SqlDocException(string header, string message)
            : this(header, message, null)
        {
        }

        public SqlDocException(string header, string message, Exception innerException)
            : base(message, innerException)
        {
            Header = header;
        }

        public string Header { get; private set; }
    }
}
