using System.Security.Authentication;

namespace ValteMex.Orion.Channels
{
	/// <summary>
	/// The TLS protocol versions the product's channels accept.
	/// </summary>
	public static class SslProtocolProvider
	{
		public static SslProtocols GetDefaultProtocols()
		{
			return SslProtocols.Tls12;
		}
	}
}
