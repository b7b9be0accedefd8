using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Serialization;
using ValteMex.Collector.Contract;
using ValteMex.Orion.Core.Models.Discovery;
using ValteMex.Orion.Topology.Common.Helpers;

namespace ValteMex.Example
{
	/// <summary>
	/// Subcommands for the collector contract (001) and the topology helpers (007).
	/// </summary>
	internal static class CollectorAndTopologyCommands
	{
		/// <summary>
		/// subnets "&lt;text&gt;": entries separated by commas, semicolons or line breaks. Checks each entry as a
		/// discovery screen would, then prints the addresses SubnetHelper finds, one a line; if an entry is
		/// rejected, prints why instead and returns 1.
		/// </summary>
		public static int Subnets(string[] args)
		{
			var entries = string.Join(",", args).Split(new[] { ',', ';', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
				.Select(e => e.Trim()).Where(e => e.Length > 0).ToArray();
			if (entries.Length == 0)
			{
				Console.Error.WriteLine("usage: subnets \"<ranges, addresses, CIDR subnets, host names>\"");
				return 2;
			}

			var rejected = entries.Select(e => new { Entry = e, Message = Validate(e) }).Where(r => r.Message != null).ToList();
			foreach (var r in rejected)
				Console.WriteLine("rejected {0}: {1}", r.Entry, r.Message);
			if (rejected.Count > 0)
				return 1;

			foreach (var ip in SubnetHelper.GetAllIPsFromText(entries))
				Console.WriteLine(ip);
			return 0;
		}

		/// <summary>
		/// Null when SubnetHelper accepts the entry, else the reason it is refused.
		/// </summary>
		private static string Validate(string entry)
		{
			string normalized;
			if (SubnetHelper.IsIpRange(entry, out normalized) || IPAddress.TryParse(entry, out _))
				return null;

			string[] parts = entry.Split('/');
			if (parts.Length == 2)
			{
				int prefix;
				if (!int.TryParse(parts[1], out prefix))
					return "the prefix is not a number";
				string mask;
				try
				{
					mask = SubnetHelper.CidrToDecimalMask(prefix);
				}
				catch (ArgumentException ex)
				{
					return ex.Message;
				}
				if (!SubnetHelper.IsCidrNotation(entry, out normalized) || !ValidationHelper.ValidateIPv4(parts[0]))
					return "not an IPv4 subnet in CIDR notation";
				var subnet = new Subnet(parts[0], mask);
				if (SubnetHelper.GetIPCount(mask) == 0)
					return "the subnet has no host addresses";
				if (SubnetHelper.IsHugeSubnet(subnet))
					return string.Format("the subnet is huge ({0} host addresses)", SubnetHelper.GetIPCount(mask));
				return null;
			}

			string[] ends = entry.Split('-');
			if (ends.Length == 2 && ValidationHelper.ValidateIPv4(ends[0].Trim()) && ValidationHelper.ValidateIPv4(ends[1].Trim()))
				return "the range starts after its end";
			if (!ValidationHelper.ValidateHostName(entry))
				return "not an address, range, subnet or host name";
			if (SubnetHelper.GetIPsFromHostNames(new[] { entry }).Count == 0)
				return "the host name has no IPv4 address";
			return null;
		}

		/// <summary>
		/// propertybag [key=value …]: a result provider, started by the collector's Startup, hands the bag to
		/// a subscribed consumer through DataReady; the consumer writes it as XML, which is printed. Values
		/// are numbers, true/false, comma lists (string[] or int[]) or text; without arguments a sample bag.
		/// </summary>
		public static int PropertyBagXml(string[] args)
		{
			if (args.Length == 0)
				args = new[] { "PollingPlanID=example-node-plan", "EntityIdentifier=N:1", "Status=1", "Responding=true", "Caption=core-sw1" };

			var bag = new PropertyBag();
			foreach (var arg in args)
			{
				int eq = arg.IndexOf('=');
				if (eq <= 0)
				{
					Console.Error.WriteLine("usage: propertybag [key=value ...]");
					return 2;
				}
				bag[arg.Substring(0, eq)] = ParseValue(arg.Substring(eq + 1));
			}

			var app = new ExampleCollectorApp();
			var provider = new SingleBagProvider(bag);
			var consumer = new XmlConsumer();
			provider.Initialize(app);
			using (provider.Subscribe(consumer))
			{
				try
				{
					app.Start();
				}
				catch (InvalidOperationException ex)
				{
					Console.WriteLine("the consumer could not write the bag: {0}", ex.GetBaseException().Message);
					return 1;
				}
				finally
				{
					app.Stop();
				}
			}
			Console.WriteLine(consumer.Xml);
			return 0;
		}

		private static object ParseValue(string text)
		{
			int number;
			bool flag;
			if (int.TryParse(text, out number))
				return number;
			if (bool.TryParse(text, out flag))
				return flag;
			if (!text.Contains(","))
				return text;
			var items = text.Split(',');
			var numbers = new List<int>();
			foreach (var item in items)
			{
				if (!int.TryParse(item, out number))
					return items;
				numbers.Add(number);
			}
			return numbers.ToArray();
		}

		/// <summary>
		/// The collector host's part: raises Startup and Shutdown.
		/// </summary>
		private sealed class ExampleCollectorApp : ICollectorApp
		{
			public CollectorAppSetting Setting => CollectorAppSetting.AllInOne;
			public IHostServiceProvider Host => null;
			public event EventHandler<EventArgs> Shutdown;
			public event EventHandler<EventArgs> Startup;
			public void Start() => Startup?.Invoke(this, EventArgs.Empty);
			public void Stop() => Shutdown?.Invoke(this, EventArgs.Empty);
		}

		/// <summary>
		/// A plug-in's result provider that reports one bag when the collector starts.
		/// </summary>
		private sealed class SingleBagProvider : BaseResultProvider
		{
			private readonly PropertyBag bag;

			public SingleBagProvider(PropertyBag bag) : base("example")
			{
				this.bag = bag;
			}

			public override void Start()
			{
				DataReady(bag);
			}
		}

		/// <summary>
		/// A result consumer that keeps the XML form of the last bag it received.
		/// </summary>
		private sealed class XmlConsumer : IResultConsumer
		{
			public string Xml { get; private set; }

			public void OnProcessData(PropertyBag result)
			{
				using (var writer = new StringWriter())
				{
					new XmlSerializer(typeof(PropertyBag)).Serialize(writer, result);
					Xml = writer.ToString();
				}
			}
		}
	}
}
