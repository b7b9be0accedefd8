using System;

namespace ValteMex.Orion.Discovery.Contract
{
	/// <summary>
	/// A named value carried by a discovered element.
	/// </summary>
	[Serializable]
	public abstract class DiscoveredPropertyBase
	{
		protected DiscoveredPropertyBase(string name)
		{
			Name = name;
		}

		public string Name { get; private set; }

		public object Value { get; set; }
	}

	/// <summary>
	/// A property holding a value of type <typeparamref name="T"/>; it starts with T's default value.
	/// </summary>
	[Serializable]
	public class DiscoveredPropertyOfT<T> : DiscoveredPropertyBase
	{
		public DiscoveredPropertyOfT(string name)
			: base(name)
		{
			Value = default(T);
		}
	}
}
