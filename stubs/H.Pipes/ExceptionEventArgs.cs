// Stand-in for the H.Pipes named-pipe library (not served by any registry): only the event
// arguments the agent's pipe server interface names; the pipes themselves are System.IO.Pipes.
using System;

namespace H.Pipes.Args
{
    public class ExceptionEventArgs : EventArgs
    {
        public ExceptionEventArgs(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; }
    }
}
