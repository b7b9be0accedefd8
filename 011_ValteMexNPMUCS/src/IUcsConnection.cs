/*
 * Connection contract: open it, check or try connecting, and exchange XML request elements for XML
 * replies.
 */
using System;
using System.Xml.Linq;

namespace ValteMex.NPM.UCS
{
    public interface IUcsConnection : IDisposable
    {
        XElement Send(XElement msg);
        void Open();
        bool Connected();
        UCSConnectionStatusEnum TryConnect();
    }
}
