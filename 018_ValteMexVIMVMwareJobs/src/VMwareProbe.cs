using System;
using System.Collections.Generic;
using System.Net;
using ValteMex.Logging;
using ValteMex.VIM.Common.Models;
using ValteMex.VIM.Contract;
using ValteMex.VIM.VMware.Util.VMwareService;

namespace ValteMex.VIM.VMware.Jobs.VMwareService
{
	/// <summary>
	/// A credential to try on a vSphere service.
	/// </summary>
	[Serializable]
	public class VMwareCredential
	{
		public long CredentialID { get; set; }

		public string Username { get; set; }

		public string Password { get; set; }

		public string Description { get; set; }
	}

	/// <summary>
	/// What to probe (address, service address templates, credentials) and, after the probe, what was found.
	/// </summary>
	[Serializable]
	public class VMwareProbeInfo
	{
		public VMwareProbeInfo()
		{
			UriTemplates = new List<ServiceURI>();
			Credentials = new List<VMwareCredential>();
		}

		public List<ServiceURI> UriTemplates { get; set; }

		public string IPAddress { get; set; }

		public List<VMwareCredential> Credentials { get; set; }

		/// <summary>
		/// Whether to log in with the credentials once the service answers.
		/// </summary>
		public bool TryLogin { get; set; }

		public bool SuccessfullyConnected { get; set; }

		public bool SuccessfullyLogged { get; set; }

		/// <summary>
		/// The ID of the credential that logged in; null when none did.
		/// </summary>
		public long? CredentialPassedId { get; set; }

		/// <summary>
		/// The template of the service that answered.
		/// </summary>
		public ServiceURI UsedServiceURI { get; set; }

		public AboutInfo About { get; set; }
	}

	/// <summary>
	/// Looks for a vSphere web service on an address.
	/// </summary>
	public class VMwareProbe
	{
		private static readonly Log log = new Log();

		/// <summary>
		/// Tries each service address template in turn: the first whose service tells its API version
		/// and gives its service content is the service found; its about information is read, and
		/// with <see cref="VMwareProbeInfo.TryLogin"/> each credential is tried until one logs in.
		/// True when a service was found and, if asked, a credential logged in.
		/// </summary>
		public bool ProbeConnect(VMwareProbeInfo probeInfo, int timeout)
		{
			IPAddress address;
			string host = System.Net.IPAddress.TryParse(probeInfo.IPAddress, out address) && address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6
				? "[" + probeInfo.IPAddress + "]"
				: probeInfo.IPAddress;

			foreach (ServiceURI template in probeInfo.UriTemplates)
			{
				string url = string.Format(template.URI, host);
				List<VmwareServiceVersion> versions = VmwareVersionUtil.GetSupportedVersions(url);
				if (versions.Count == 0)
				{
					log.DebugFormat("No vSphere service at {0}.", url);
					continue;
				}

				IVmwareConnection connection = versions.Contains(VmwareServiceVersion.Vim25)
					? (IVmwareConnection)new VMwareVim25Connection("ServiceInstance")
					: new VMwareVim2Connection("ServiceInstance");
				try
				{
					connection.Connect(timeout, url);
				}
				catch (Exception ex)
				{
					log.Debug("Unable to connect to " + url, ex);
					connection.Disconnect();
					continue;
				}

				probeInfo.SuccessfullyConnected = true;
				probeInfo.UsedServiceURI = template;
				probeInfo.About = connection.ParseServiceContent();

				if (probeInfo.TryLogin)
				{
					foreach (VMwareCredential credential in probeInfo.Credentials)
					{
						try
						{
							connection.Login(credential.Username, credential.Password);
						}
						catch (Exception ex)
						{
							log.DebugFormat("Login of {0} to {1} failed: {2}", credential.Username, url, ex.Message);
							continue;
						}
						probeInfo.SuccessfullyLogged = true;
						probeInfo.CredentialPassedId = credential.CredentialID;
						break;
					}
				}

				// logs out when a credential logged in
				connection.Disconnect();
				return !probeInfo.TryLogin || probeInfo.SuccessfullyLogged;
			}
			return false;
		}
	}
}
