using System;
using System.Diagnostics;
using System.Management;
using ValteMex.Logging;
using ValteMex.Net.WMI;
using ValteMex.Orion.Core.SharedCredentials;

namespace ValteMex.Orion.Pollers.Framework.WMI
{
	/// <summary>
	/// The base of WMI pollers. <see cref="Poll"/> stores the settings, runs <see cref="DoPoll"/>, repeats it
	/// when it fails with a WMI error (up to the global settings' retry count, then returns a failed result
	/// with that error) and records how long the poll took.
	/// </summary>
	public abstract class WmiPollerBase
	{
		protected static readonly Log log = new Log();

		protected WmiPollerBase(string pollerType, string resultType)
		{
			PollerTypeName = pollerType;
			ResultTypeName = resultType;
			Manager = new WmiManager();
		}

		public string PollerTypeName { get; private set; }

		public string ResultTypeName { get; private set; }

		protected WmiManager Manager { get; private set; }

		protected GlobalSettingsBase GlobalSettings { get; private set; }

		protected SettingsBase Settings { get; private set; }

		protected Credential Credentials { get; private set; }

		public PollerResultBase Poll(GlobalSettingsBase globalSettings, SettingsBase nodeSettings, PollerSettingsBase pollerSettings, Credential credentials)
		{
			SetPameters(globalSettings, nodeSettings, credentials);
			int retries = globalSettings != null ? globalSettings.RetryCount : 0;
			Stopwatch stopwatch = Stopwatch.StartNew();
			try
			{
				for (int attempt = 0; ; attempt++)
				{
					try
					{
						return DoPoll(pollerSettings);
					}
					catch (WmiExceptionBase ex)
					{
						if (attempt >= retries)
						{
							log.Warn(string.Format("{0} poll of {1} failed after {2} attempts.", PollerTypeName, nodeSettings.TargetIP, attempt + 1), ex);
							PollerResultBase failed = CreateResultInstance();
							failed.Outcome = ResultState.Failed;
							failed.Error = new ResultError(1u, ex.Message);
							return failed;
						}
						log.DebugFormat("{0} poll of {1} failed, repeating: {2}", PollerTypeName, nodeSettings.TargetIP, ex.Message);
					}
				}
			}
			finally
			{
				RecordDuration(stopwatch.ElapsedTicks);
			}
		}

		protected void SetPameters(GlobalSettingsBase globalSettings, SettingsBase nodeSettings, Credential credentials)
		{
			GlobalSettings = globalSettings;
			Settings = nodeSettings;
			Credentials = credentials;
		}

		protected abstract PollerResultBase DoPoll(PollerSettingsBase pollerSettings);

		protected abstract PollerResultBase CreateResultInstance();

		protected virtual void RecordDuration(long elapsedTicks)
		{
			log.DebugFormat("{0} poll took {1} ms.", PollerTypeName, elapsedTicks * 1000 / Stopwatch.Frequency);
		}

		/// <summary>
		/// A request for the query on the polled node, in the root\cimv2 namespace.
		/// </summary>
		protected WmiRequest CreateWmiRequest(ObjectQuery query)
		{
			return new WmiRequest(Settings.TargetIP.ToString()) { ObjectQuery = query };
		}
	}
}
