// Stand-in for a VMware vCenter Server or ESX host: runs VCenterServer on 127.0.0.1.
using System;
using System.Threading;

namespace ValteMex.Stubs.VCenter
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: ValteMex.Stubs.VCenter.exe <port> <inventory.xml>");
                return 2;
            }
            var server = new VCenterServer(args[1], int.Parse(args[0]));
            server.Start();
            Console.WriteLine("{0} listening on http://127.0.0.1:{1}/sdk", (string)server.Inventory.Element("about").Attribute("fullName"), server.Port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
