/*
 * Exception carrying a message, with the raw response text kept in the public Response field so
 * callers can inspect it.
 */
using System;

namespace ValteMex.NPM.UCS
{
    public class UCSInvalidMessageException : Exception
    {
        public string Response;

        public UCSInvalidMessageException(string message, string response)
            : base(message)
        {
            Response = response;
        }
    }
}
