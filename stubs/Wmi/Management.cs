// Stand-in for the framework's System.Management (WMI client): Mono's own assembly throws
// NotImplementedException. Only the classes and members the Hyper-V poller (005) and the WMI wrapper
// (015, ValteMex.Net.WMI) call are here. Queries and method calls are answered from a repository file
// of the target computer (see WmiRepository).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace System.Management
{
	/// <summary>A WMI error, as the real client reports it.</summary>
	public class ManagementException : SystemException
	{
		public ManagementException(string message) : base(message) { }
	}

	/// <summary>The options of an enumeration; the repository answers at once, so they only carry values.</summary>
	public class EnumerationOptions
	{
		public EnumerationOptions()
		{
			BlockSize = 1;
			ReturnImmediately = true;
			Rewindable = true;
		}

		public int BlockSize { get; set; }
		public bool ReturnImmediately { get; set; }
		public bool Rewindable { get; set; }
	}

	public class ObjectGetOptions
	{
	}

	public class InvokeMethodOptions
	{
	}

	/// <summary>A path like \\server\root\virtualization:Class.Key="value".</summary>
	public class ManagementPath
	{
		public ManagementPath()
		{
		}

		public ManagementPath(string path)
		{
			Path = path;
		}

		public string Server { get; set; }
		public string NamespacePath { get; set; }
		public string RelativePath { get; set; }

		public string ClassName
		{
			get
			{
				var rel = RelativePath ?? string.Empty;
				var dot = rel.IndexOf('.');
				return dot < 0 ? rel : rel.Substring(0, dot);
			}
		}

		public string Path
		{
			get
			{
				var sb = new StringBuilder();
				if (!string.IsNullOrEmpty(Server))
					sb.Append(@"\\").Append(Server).Append('\\');
				if (!string.IsNullOrEmpty(NamespacePath))
					sb.Append(NamespacePath.TrimStart('\\'));
				if (!string.IsNullOrEmpty(RelativePath))
				{
					if (sb.Length > 0)
						sb.Append(':');
					sb.Append(RelativePath);
				}
				return sb.ToString();
			}
			set
			{
				Server = NamespacePath = RelativePath = null;
				var rest = value ?? string.Empty;
				if (rest.StartsWith(@"\\", StringComparison.Ordinal))
				{
					var end = rest.IndexOf('\\', 2);
					Server = end < 0 ? rest.Substring(2) : rest.Substring(2, end - 2);
					rest = end < 0 ? string.Empty : rest.Substring(end + 1);
				}
				var colon = rest.IndexOf(':');
				if (colon >= 0)
				{
					NamespacePath = rest.Substring(0, colon);
					RelativePath = rest.Substring(colon + 1);
				}
				else if (Server != null || rest.IndexOf('\\') >= 0)
					NamespacePath = rest;
				else
					RelativePath = rest;
			}
		}

		public override string ToString()
		{
			return Path;
		}
	}

	/// <summary>A connection to one namespace of one computer.</summary>
	public class ManagementScope
	{
		private WmiRepository repository;

		public ManagementScope(string path)
		{
			Path = new ManagementPath(path);
		}

		public ManagementPath Path { get; private set; }

		/// <summary>Opens the target computer's repository and checks that the namespace is there.</summary>
		public void Connect()
		{
			var server = string.IsNullOrEmpty(Path.Server) ? "." : Path.Server;
			var found = WmiRepository.Open(server);
			found.GetNamespace(Path.NamespacePath);
			repository = found;
		}

		internal WmiRepository.Namespace Namespace
		{
			get
			{
				if (repository == null)
					Connect();
				return repository.GetNamespace(Path.NamespacePath);
			}
		}
	}

	public class ObjectQuery
	{
		public virtual string QueryString { get; set; }

		public override string ToString()
		{
			return QueryString;
		}
	}

	/// <summary>SELECT properties FROM class [WHERE condition].</summary>
	public class SelectQuery : ObjectQuery
	{
		public SelectQuery(string className, string condition, string[] selectedProperties)
		{
			ClassName = className;
			Condition = condition;
			SelectedProperties = selectedProperties ?? new string[0];
		}

		public string ClassName { get; set; }
		public string Condition { get; set; }
		public string[] SelectedProperties { get; set; }

		public override string QueryString
		{
			get
			{
				var props = SelectedProperties.Length == 0 ? "*" : string.Join(",", SelectedProperties);
				var text = "select " + props + " from " + ClassName;
				return string.IsNullOrEmpty(Condition) ? text : text + " where " + Condition;
			}
			// Setting the query text throws in this stub, whereas the real SelectQuery parses the
			// assigned WQL into its class name, condition and selected properties.
			set { throw new NotSupportedException("A SelectQuery is built from its class, condition and properties."); }
		}
	}

	public class PropertyData
	{
		internal PropertyData(string name, object value)
		{
			Name = name;
			Value = value;
		}

		public string Name { get; private set; }
		public object Value { get; set; }
	}

	public class PropertyDataCollection : IEnumerable
	{
		internal readonly List<PropertyData> Items = new List<PropertyData>();

		internal PropertyData Find(string name)
		{
			return Items.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
		}

		public PropertyData this[string propertyName]
		{
			get
			{
				var p = Find(propertyName);
				if (p == null)
					throw new ManagementException("Not found");
				return p;
			}
		}

		public IEnumerator GetEnumerator()
		{
			return Items.GetEnumerator();
		}
	}

	/// <summary>A WMI object: named, typed property values.</summary>
	public class ManagementBaseObject : IDisposable
	{
		private readonly PropertyDataCollection properties = new PropertyDataCollection();

		internal ManagementBaseObject(string className)
		{
			ClassName = className;
		}

		internal string ClassName { get; private set; }

		public PropertyDataCollection Properties { get { return properties; } }

		/// <summary>Reads or writes a property; a name the object does not have throws, as in WMI.</summary>
		public object this[string propertyName]
		{
			get { return properties[propertyName].Value; }
			set
			{
				var p = properties.Find(propertyName);
				if (p == null)
					throw new ManagementException("Not found");
				p.Value = value;
			}
		}

		internal void Add(string name, object value)
		{
			properties.Items.Add(new PropertyData(name, value));
		}

		/// <summary>
		/// Disposing does nothing in this stub, whereas the real object releases the COM object
		/// behind it.
		/// </summary>
		public void Dispose()
		{
		}
	}

	/// <summary>An instance in a namespace; it can run the methods its class offers.</summary>
	public class ManagementObject : ManagementBaseObject
	{
		private readonly ManagementScope scope;

		internal ManagementObject(ManagementScope scope, string className)
			: base(className)
		{
			this.scope = scope;
		}

		public ManagementBaseObject GetMethodParameters(string methodName)
		{
			return WmiMethods.GetInParameters(ClassName, methodName);
		}

		/// <summary>
		/// The options argument is ignored in this stub, while the real call applies it, for
		/// example its timeout.
		/// </summary>
		public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
		{
			return WmiMethods.Invoke(scope.Namespace, ClassName, methodName, inParameters);
		}
	}

	public class ManagementObjectCollection : IEnumerable, IDisposable
	{
		private readonly List<ManagementBaseObject> items;

		internal ManagementObjectCollection(List<ManagementBaseObject> items)
		{
			this.items = items;
		}

		public IEnumerator GetEnumerator()
		{
			return items.GetEnumerator();
		}

		public void Dispose()
		{
		}
	}

	public class ManagementClass : ManagementObject
	{
		private readonly ManagementScope classScope;

		public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options)
			: base(scope, path.ClassName)
		{
			classScope = scope;
		}

		/// <summary>Every instance of the class; a class the namespace does not have throws.</summary>
		public ManagementObjectCollection GetInstances()
		{
			var ns = classScope.Namespace;
			return new ManagementObjectCollection(ns.GetClass(ClassName)
				.Select(i => (ManagementBaseObject)i.ToObject(classScope, ClassName, null)).ToList());
		}
	}

	public class ManagementObjectSearcher : IDisposable
	{
		public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query, EnumerationOptions options)
		{
			Scope = scope;
			Query = query;
			Options = options;
		}

		public ManagementScope Scope { get; set; }
		public ObjectQuery Query { get; set; }
		public EnumerationOptions Options { get; set; }

		/// <summary>Runs the WQL query on the scope's namespace.</summary>
		public ManagementObjectCollection Get()
		{
			// The enumeration options are ignored and every row is read at once, whereas the real
			// searcher uses them for block size, immediate return and rewinding.
			var query = WqlSelect.Parse(Query.QueryString);
			var ns = Scope.Namespace;
			var instances = ns.GetClass(query.ClassName);
			// Unknown selected properties are rejected only when the class has instances, so a
			// query on a class with no instances passes, whereas real WMI checks the names against
			// the class schema and rejects them either way.
			if (query.Properties != null && instances.Count > 0 && query.Properties.Any(p => !instances.Any(i => i.Has(p))))
				throw new ManagementException("Invalid query ");
			var rows = instances
				.Where(i => query.Matches(i))
				.Select(i => (ManagementBaseObject)i.ToObject(Scope, query.ClassName.Trim(), query.Properties))
				.ToList();
			return new ManagementObjectCollection(rows);
		}

		public void Dispose()
		{
		}
	}
}
