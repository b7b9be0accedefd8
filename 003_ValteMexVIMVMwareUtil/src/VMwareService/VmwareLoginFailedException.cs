/*
 * Defines the exception for a failed VMware login. The constructors that take a message pass it
 * through. The parameterless and inner-exception-only constructors use a default text. The
 * protected constructor supports serialization.
 */
using System;
using System.Runtime.Serialization;

namespace ValteMex.VIM.VMware.Util.VMwareService
{
    public class VmwareLoginFailedException : Exception
    {
        /// <summary>
        /// Used by the two constructors that receive no message.
        /// </summary>
        private const string DefaultExceptionMessage = "Can't login to VMware device.";

        public VmwareLoginFailedException()
            : base(DefaultExceptionMessage)
        {
        }

        public VmwareLoginFailedException(string message)
            : base(message)
        {
        }

        public VmwareLoginFailedException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public VmwareLoginFailedException(Exception innerException)
            : base(DefaultExceptionMessage, innerException)
        {
        }

        protected VmwareLoginFailedException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
