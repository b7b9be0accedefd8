// Stand-in for a computer's WMI repository: the namespaces, classes and instances (typed property values)
// of one computer, read from an XML file. The environment variable VALTEMEX_WMI_REPOSITORY names a folder
// holding one file per computer, "<computer>.xml" (the computer as the client names it, e.g. 127.0.0.1).
// File shape:
//   <repository><namespace name="root\cimv2"><class name="Win32_Processor">
//     <instance><p name="NumberOfCores" type="uint32">4</p><p name="Ids" type="uint16[]"><v>2</v></p></instance>
//   </class></namespace></repository>
// Types: string, boolean, uint8, sint8, uint16, sint16, uint32, sint32, uint64, sint64, real32, real64, each
// also as an array ("type[]"); null="true" gives a null value.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace System.Management
{
	internal sealed class WmiRepository
	{
		public const string FolderVariable = "VALTEMEX_WMI_REPOSITORY";

		private readonly Dictionary<string, Namespace> namespaces = new Dictionary<string, Namespace>(StringComparer.OrdinalIgnoreCase);

		/// <summary>Loads the repository file of the computer; a computer without one is unreachable.</summary>
		public static WmiRepository Open(string computer)
		{
			var folder = Environment.GetEnvironmentVariable(FolderVariable);
			var file = string.IsNullOrEmpty(folder) ? null : System.IO.Path.Combine(folder, computer + ".xml");
			if (file == null || !File.Exists(file))
				throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
			var repository = new WmiRepository();
			foreach (var ns in XDocument.Load(file).Root.Elements("namespace"))
			{
				var target = new Namespace();
				foreach (var cls in ns.Elements("class"))
					target.Classes[((string)cls.Attribute("name")).Trim()] = cls.Elements("instance").Select(Instance.Read).ToList();
				repository.namespaces[Normalize((string)ns.Attribute("name"))] = target;
			}
			return repository;
		}

		private static string Normalize(string ns)
		{
			return (ns ?? @"root\cimv2").Replace('/', '\\').Trim('\\');
		}

		public Namespace GetNamespace(string name)
		{
			Namespace ns;
			if (!namespaces.TryGetValue(Normalize(name), out ns))
				throw new ManagementException("Invalid namespace ");
			return ns;
		}

		internal sealed class Namespace
		{
			public readonly Dictionary<string, List<Instance>> Classes = new Dictionary<string, List<Instance>>(StringComparer.OrdinalIgnoreCase);

			/// <summary>The instances of a class; WQL class names are case-insensitive.</summary>
			public List<Instance> GetClass(string className)
			{
				List<Instance> instances;
				if (className == null || !Classes.TryGetValue(className.Trim(), out instances))
					throw new ManagementException("Invalid class ");
				return instances;
			}
		}

		internal sealed class Instance
		{
			public readonly List<KeyValuePair<string, object>> Values = new List<KeyValuePair<string, object>>();

			public static Instance Read(XElement element)
			{
				var instance = new Instance();
				foreach (var p in element.Elements("p"))
				{
					var type = (string)p.Attribute("type") ?? "string";
					object value = null;
					if ((string)p.Attribute("null") != "true")
					{
						if (type.EndsWith("[]", StringComparison.Ordinal))
						{
							var itemType = type.Substring(0, type.Length - 2);
							var items = p.Elements("v").Select(v => Convert(itemType, v.Value)).ToArray();
							var array = Array.CreateInstance(ClrType(itemType), items.Length);
							Array.Copy(items, array, items.Length);
							value = array;
						}
						else
							value = Convert(type, p.Value);
					}
					instance.Values.Add(new KeyValuePair<string, object>((string)p.Attribute("name"), value));
				}
				return instance;
			}

			private static Type ClrType(string cimType)
			{
				switch (cimType)
				{
					case "string": return typeof(string);
					case "boolean": return typeof(bool);
					case "uint8": return typeof(byte);
					case "sint8": return typeof(sbyte);
					case "uint16": return typeof(ushort);
					case "sint16": return typeof(short);
					case "uint32": return typeof(uint);
					case "sint32": return typeof(int);
					case "uint64": return typeof(ulong);
					case "sint64": return typeof(long);
					case "real32": return typeof(float);
					case "real64": return typeof(double);
					default: throw new InvalidDataException("Unknown CIM type " + cimType);
				}
			}

			private static object Convert(string cimType, string text)
			{
				return System.Convert.ChangeType(text, ClrType(cimType), CultureInfo.InvariantCulture);
			}

			public bool Has(string name)
			{
				return Values.Any(v => string.Equals(v.Key, name, StringComparison.OrdinalIgnoreCase));
			}

			public object Get(string name)
			{
				return Values.FirstOrDefault(v => string.Equals(v.Key, name, StringComparison.OrdinalIgnoreCase)).Value;
			}

			/// <summary>The instance as an object holding the selected properties (all when none are named).</summary>
			public ManagementObject ToObject(ManagementScope scope, string className, string[] properties)
			{
				var obj = new ManagementObject(scope, className);
				if (properties == null)
				{
					foreach (var v in Values)
						obj.Add(v.Key, v.Value);
					return obj;
				}
				foreach (var name in properties)
				{
					var found = Values.FirstOrDefault(v => string.Equals(v.Key, name, StringComparison.OrdinalIgnoreCase));
					obj.Add(found.Key ?? name, found.Value);
				}
				return obj;
			}
		}
	}
}
