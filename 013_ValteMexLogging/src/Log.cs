using System;
using System.Diagnostics;
using log4net;
using log4net.Core;

namespace ValteMex.Logging
{
	/// <summary>
	/// The product's logger: a thin wrapper over a log4net logger named after the type that creates it.
	/// </summary>
	public class Log
	{
		private readonly ILog log;

		/// <summary>
		/// Creates a logger named after the calling type.
		/// </summary>
		public Log()
			: this(new StackFrame(1, false).GetMethod()?.DeclaringType ?? typeof(Log))
		{
		}

		public Log(Type type)
		{
			log = LogManager.GetLogger(type);
		}

		public bool IsDebugEnabled => log.IsDebugEnabled;

		public bool IsVerboseEnabled => log.Logger.IsEnabledFor(Level.Verbose);

		public void Verbose(object message) => log.Logger.Log(typeof(Log), Level.Verbose, message, null);

		public void Verbose(object message, Exception exception) => log.Logger.Log(typeof(Log), Level.Verbose, message, exception);

		public void VerboseFormat(string format, params object[] args)
		{
			if (IsVerboseEnabled)
				Verbose(string.Format(format, args));
		}

		public void Debug(object message) => log.Debug(message);

		public void Debug(object message, Exception exception) => log.Debug(message, exception);

		public void DebugFormat(string format, params object[] args) => log.DebugFormat(format, args);

		public void Info(object message) => log.Info(message);

		public void InfoFormat(string format, params object[] args) => log.InfoFormat(format, args);

		public void Warn(object message) => log.Warn(message);

		public void Warn(object message, Exception exception) => log.Warn(message, exception);

		public void WarnFormat(string format, params object[] args) => log.WarnFormat(format, args);

		public void Error(object message) => log.Error(message);

		public void Error(object message, Exception exception) => log.Error(message, exception);

		public void ErrorFormat(string format, params object[] args) => log.ErrorFormat(format, args);

		/// <summary>
		/// Logs the entry to the calling method now and its exit when the returned block is disposed.
		/// </summary>
		public IDisposable Block()
		{
			var method = new StackFrame(1, false).GetMethod();
			var name = method == null ? "block" : method.DeclaringType?.Name + "." + method.Name;
			Debug("Entering " + name);
			return new LogBlock(this, name);
		}

		private sealed class LogBlock : IDisposable
		{
			private readonly Log owner;
			private readonly string name;

			public LogBlock(Log owner, string name)
			{
				this.owner = owner;
				this.name = name;
			}

			public void Dispose() => owner.Debug("Leaving " + name);
		}
	}
}
