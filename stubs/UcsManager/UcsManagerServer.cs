// Stand-in for a UCS Manager: answers the XML API methods the NPM UCS client sends (aaaLogin,
// aaaLogout, configResolveClasses, configResolveClass with a ge/gt filter) over HTTP POST to /nuova on
// 127.0.0.1, from an inventory file of users and managed objects.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace ValteMex.Stubs.UcsManager
{
	/// <summary>
	/// The inventory file holds &lt;users&gt; (&lt;user name= password=/&gt;) and &lt;objects&gt;, whose children are the
	/// managed objects, each an element named by its class with its attributes.
	/// </summary>
	public class UcsManagerServer : IDisposable
	{
		private readonly Dictionary<string, string> users;
		private readonly List<XElement> objects;
		/// <summary>
		/// Cookies never expire here and are removed only by aaaLogout, while a real UCS Manager
		/// drops a session that is not renewed by aaaRefresh within its refresh period.
		/// </summary>
		private readonly HashSet<string> sessions = new HashSet<string>();
		private HttpListener listener;
		private Thread thread;

		public UcsManagerServer(string inventoryFile)
		{
			var inventory = XElement.Load(inventoryFile);
			users = inventory.Element("users").Elements("user")
				.ToDictionary(u => (string)u.Attribute("name"), u => (string)u.Attribute("password"));
			objects = inventory.Element("objects").Elements().ToList();
		}

		public void Start(int port)
		{
			listener = new HttpListener();
			listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
			listener.Start();
			thread = new Thread(Serve) { IsBackground = true, Name = "UcsManager" };
			thread.Start();
		}

		public void Dispose()
		{
			if (listener != null)
			{
				listener.Close();
				listener = null;
			}
		}

		private void Serve()
		{
			var own = listener;
			while (own.IsListening)
			{
				HttpListenerContext context;
				try
				{
					context = own.GetContext();
				}
				catch (Exception)
				{
					return;
				}

				using (var response = context.Response)
				{
					if (context.Request.HttpMethod != "POST" || context.Request.Url.AbsolutePath != "/nuova")
					{
						response.StatusCode = 404;
						continue;
					}

					string body;
					using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
						body = reader.ReadToEnd();

					byte[] answer = Encoding.UTF8.GetBytes(Answer(body).ToString(SaveOptions.DisableFormatting));
					response.ContentType = "text/xml";
					response.ContentLength64 = answer.Length;
					response.OutputStream.Write(answer, 0, answer.Length);
				}
			}
		}

		/// <summary>
		/// The reply to one request document: the method's answer, or the method element with errorCode,
		/// invocationResult and errorDescr.
		/// </summary>
		public XElement Answer(string body)
		{
			XElement request;
			try
			{
				request = XElement.Parse(body);
			}
			catch (Exception ex)
			{
				return Error(new XElement("error"), "101", "malformed request: " + ex.Message);
			}

			lock (sessions)
			{
				switch (request.Name.LocalName)
				{
					case "aaaLogin": return Login(request);
					case "aaaLogout": return Logout(request);
				}

				if (!sessions.Contains((string)request.Attribute("cookie") ?? ""))
					return Error(request, "552", "Authorization required");

				switch (request.Name.LocalName)
				{
					case "configResolveClasses":
						var classIds = request.Elements("inIds").Elements("classId").Select(c => (string)c.Attribute("value")).ToList();
						return Reply(request, objects.Where(o => classIds.Contains(o.Name.LocalName)));
					case "configResolveClass":
						return ResolveClass(request);
					// aaaRefresh is a standard method of the real API, but here it ends up in this
					// branch and gets error 103.
					default:
						return Error(request, "103", "unsupported method " + request.Name.LocalName);
				}
			}
		}

		private XElement Login(XElement request)
		{
			string name = (string)request.Attribute("inName") ?? "";
			string password;
			if (!users.TryGetValue(name, out password) || password != (string)request.Attribute("inPassword"))
				return Error(request, "551", "Authentication failed");

			string cookie = Guid.NewGuid().ToString("N");
			sessions.Add(cookie);
			return new XElement("aaaLogin",
				new XAttribute("cookie", ""),
				new XAttribute("response", "yes"),
				new XAttribute("outCookie", cookie),
				new XAttribute("outRefreshPeriod", "600"),
				new XAttribute("outName", name));
		}

		private XElement Logout(XElement request)
		{
			bool known = sessions.Remove((string)request.Attribute("inCookie") ?? "");
			return new XElement("aaaLogout",
				new XAttribute("cookie", ""),
				new XAttribute("response", "yes"),
				new XAttribute("outStatus", known ? "success" : "failure"));
		}

		/// <summary>
		/// All objects of classId, kept when the filter's property compares ge (or gt) to its value as text,
		/// which orders the manager's ISO times.
		/// </summary>
		private XElement ResolveClass(XElement request)
		{
			string classId = (string)request.Attribute("classId");
			var found = objects.Where(o => o.Name.LocalName == classId);
			var filter = request.Elements("inFilter").Elements().FirstOrDefault();
			if (filter != null)
			{
				string property = (string)filter.Attribute("property");
				string value = (string)filter.Attribute("value");
				Func<int, bool> keep;
				switch (filter.Name.LocalName)
				{
					case "ge": keep = c => c >= 0; break;
					case "gt": keep = c => c > 0; break;
					// The real API also has filters such as eq, ne, lt, le, wcard, and, or and
					// not, and this stub answers them with error 102.
					default: return Error(request, "102", "unsupported filter " + filter.Name.LocalName);
				}
				found = found.Where(o => o.Attribute(property) != null
					&& keep(string.CompareOrdinal((string)o.Attribute(property), value)));
			}
			return Reply(request, found);
		}

		private static XElement Reply(XElement request, IEnumerable<XElement> found)
		{
			return new XElement(request.Name.LocalName,
				new XAttribute("cookie", (string)request.Attribute("cookie") ?? ""),
				new XAttribute("response", "yes"),
				new XElement("outConfigs", found.Select(o => new XElement(o))));
		}

		private static XElement Error(XElement request, string code, string description)
		{
			return new XElement(request.Name.LocalName,
				new XAttribute("cookie", (string)request.Attribute("cookie") ?? ""),
				new XAttribute("response", "yes"),
				new XAttribute("errorCode", code),
				new XAttribute("invocationResult", "unidentified-fail"),
				new XAttribute("errorDescr", description));
		}
	}
}
