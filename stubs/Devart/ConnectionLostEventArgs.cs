// Stand-in for Devart dotConnect (not the vendor's code): what a ConnectionLost handler receives
// and answers, written from the MySqlHelper and OracleHelper handlers.
using System;

namespace Devart.Common
{
    public enum ConnectionLostCause { RuntimeError = 1 }

    public enum ConnectionLostContext { Execute = 0 }

    public enum RetryMode { ThrowException = 0, RetryAll = 1 }

    public class ConnectionLostEventArgs : EventArgs
    {
        public ConnectionLostEventArgs(ConnectionLostCause cause, ConnectionLostContext context, int attemptNumber)
        {
            Cause = cause;
            Context = context;
            AttemptNumber = attemptNumber;
        }

        public ConnectionLostCause Cause { get; }
        public ConnectionLostContext Context { get; }

        /// <summary>1 for the first loss of one command, 2 after one retry, and so on.</summary>
        public int AttemptNumber { get; }

        /// <summary>ThrowException unless the handler asks for the command to be run again.</summary>
        public RetryMode RetryMode { get; set; } = RetryMode.ThrowException;
    }
}
