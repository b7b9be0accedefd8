/*
 * Marks a class; allowed once per class and inherited by subclasses.
 */
using System;

namespace ValteMex.Collector.Contract
{
	[AttributeUsage(AttributeTargets.Class, Inherited = true, AllowMultiple = false)]
	public sealed class CentralServerOnlyAttribute : Attribute
	{
	}
}
