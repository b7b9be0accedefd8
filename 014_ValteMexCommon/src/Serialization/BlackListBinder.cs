/*
 * Refuses to deserialize listed types. BindToType resolves the requested type from its names and
 * passes it to CheckBlackListedType, which throws SerializationException when the type's full name
 * appears in BlackList. CheckBlackListedType is public, so other code can check a type it obtained
 * some other way.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;

namespace ValteMex.Serialization.Json.Binders
{
	/// <summary>
	/// A serialization binder that refuses types known to be unsafe to deserialize.
	/// </summary>
	public class BlackListBinder : SerializationBinder
	{
		/// <summary>
		/// Entries are full names, with '+' for nested types; Contains compares them exactly and
		/// case-sensitively.
		/// </summary>
		private static readonly string[] BlackList =
		{
			"System.Windows.Data.ObjectDataProvider",
			"System.Windows.Markup.XamlReader",
			"System.Windows.ResourceDictionary",
			"System.Configuration.Install.AssemblyInstaller",
			"System.Activities.Presentation.WorkflowDesigner",
			"System.Management.Automation.PSObject",
			"System.Security.Principal.WindowsIdentity",
			"System.Security.Principal.WindowsPrincipal",
			"System.Security.Claims.ClaimsIdentity",
			"System.IdentityModel.Tokens.SessionSecurityToken",
			"System.Web.Security.RolePrincipal",
			"System.Data.DataViewManager",
			"System.Xml.XmlDocument",
			"System.Xml.XmlDataDocument",
			"System.CodeDom.Compiler.TempFileCollection",
			"System.IO.FileSystemInfo",
			"System.Diagnostics.Process",
			"System.Diagnostics.ProcessStartInfo",
			"System.Runtime.Remoting.ObjRef",
			"System.Resources.ResourceSet",
			"System.Resources.ResXResourceSet",
			"System.Windows.Forms.AxHost+State",
			"System.DelegateSerializationHolder",
		};

		/// <summary>
		/// Throws <see cref="SerializationException"/> when <paramref name="type"/> is black-listed.
		/// </summary>
		public static void CheckBlackListedType(Type type)
		{
			if (type != null && BlackList.Contains(type.FullName))
				throw new SerializationException($"Type '{type.FullName}' is not allowed to be deserialized.");
		}

		public override Type BindToType(string assemblyName, string typeName)
		{
			// Type.GetType returns null for a name it cannot resolve, and that null is returned
			// unchecked.
			var type = Type.GetType($"{typeName}, {assemblyName}");
			CheckBlackListedType(type);
			return type;
		}
	}
}
