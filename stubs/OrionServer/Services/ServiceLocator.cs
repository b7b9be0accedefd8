// Stand-in for the Orion server's service locator and service container: the business layer's
// single-instance services (data access objects, publishers) by the interface they implement.
using System;
using System.Collections.Generic;

namespace ValteMex.Orion.Core.Common
{
	/// <summary>
	/// Creates and holds one instance of each service implementation, by service type.
	/// </summary>
	public class ServiceContainer
	{
		private readonly Dictionary<Type, object> services = new Dictionary<Type, object>();

		public void Initialize()
		{
			services.Clear();
		}

		/// <summary>
		/// Creates each implementation (a non-public constructor is enough) and registers it under its service type.
		/// </summary>
		public void Load(KeyValuePair<Type, Type>[] types)
		{
			foreach (KeyValuePair<Type, Type> pair in types)
				services[pair.Key] = Activator.CreateInstance(pair.Value, true);
		}

		internal IDictionary<Type, object> Services
		{
			get { return services; }
		}
	}

	/// <summary>
	/// The process-wide services of the business layer.
	/// </summary>
	public static class ServiceLocator
	{
		private static readonly object syncRoot = new object();
		private static ServiceContainer container;

		public static object SyncRoot
		{
			get { return syncRoot; }
		}

		public static bool IsInitialized
		{
			get { lock (syncRoot) return container != null; }
		}

		/// <summary>
		/// Installs the container; an installed one is replaced only when <paramref name="replace"/> is set.
		/// </summary>
		public static void Initialize(ServiceContainer serviceContainer, bool replace)
		{
			lock (syncRoot)
			{
				if (container == null || replace)
					container = serviceContainer;
			}
		}

		public static void AddOrReplaceService<T>(T service)
		{
			lock (syncRoot)
			{
				if (container == null)
					throw new InvalidOperationException("The service locator is not initialized.");
				container.Services[typeof(T)] = service;
			}
		}

		public static T GetService<T>()
		{
			lock (syncRoot)
			{
				object service;
				if (container == null || !container.Services.TryGetValue(typeof(T), out service))
					throw new InvalidOperationException("Service " + typeof(T).Name + " is not registered.");
				return (T)service;
			}
		}
	}
}
