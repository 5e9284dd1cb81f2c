using System;

namespace TeldeTo.Cloud.ClientLibrary.Service.Exceptions
{
    /// <summary>
    /// Thrown instead of calling an API while its use is suspended (for example during a
    /// timeout-free period).
    /// </summary>
    public class ApiNotUsableException : Exception
    {
        public ApiNotUsableException(string message) : base(message) { }
    }
}
