using System.Collections.Generic;
using ValteMex.Collector.Contract;
using Xunit;

namespace ValteMex.Tests.Collector
{
	public class ResultProviderTests
	{
		[Fact]
		public void Placeholder()
		{
			var bag = new PropertyBag();
			bag["a"] = 1;
			Assert.Equal(1, bag["a"]);
		}
	}
}
