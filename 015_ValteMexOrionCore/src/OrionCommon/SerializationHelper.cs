namespace ValteMex.Orion.Common
{
	/// <summary>
	/// XML text form of data contracts, through <see cref="ContractSerializer"/> (the known types
	/// come from the object's own contract).
	/// </summary>
	public static class SerializationHelper
	{
		public static string ToXmlString(object value)
		{
			return ContractSerializer.ToXmlString(value);
		}
	}
}
