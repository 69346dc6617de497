using System;

namespace Amy
{
    // A reply the wrapper cannot use (e.g. an unexpected finish reason).
    public class AmyException : Exception
    {
        public AmyException(string message) : base(message) { }
    }
}
