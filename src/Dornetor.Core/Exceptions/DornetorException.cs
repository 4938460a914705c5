using System;
using System.Collections;
using Dornetor.Enums;

namespace Dornetor.Exceptions
{
    /// <summary>
    /// The library's own exception. A numeric code takes its message from the ErrorCodes resources;
    /// the collection-initializer form { { "Key", value } } adds entries to Data.
    /// </summary>
    public class DornetorException : Exception, IEnumerable
    {
        /// <summary>
        /// The error code, or 0 when the exception was made from a message alone.
        /// </summary>
        public int Code { get; }

        public DornetorException(string message) : base(message) { }

        public DornetorException(string message, Exception innerException) : base(message, innerException) { }

        public DornetorException(int code) : this(code, null) { }

        public DornetorException(int code, Exception innerException) : base(ErrorCodes.GetMessage(code), innerException)
        {
            this.Code = code;
        }

        // Internal so that Visual Basic's New DornetorException(text, Nothing) stays unambiguous.
        internal DornetorException(string message, int code) : base(message)
        {
            this.Code = code;
        }

        public void Add(object key, object value)
        {
            this.Data[key] = value;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.Data.GetEnumerator();
        }
    }
}
