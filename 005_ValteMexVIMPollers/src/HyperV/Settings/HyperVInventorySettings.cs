/*
 * Declares the Hyper-V inventory settings as a data contract type that adds nothing to the
 * inventory settings base but serializes under its own contract name.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;
using ValteMex.Orion.Pollers.Framework;

namespace ValteMex.VIM.Pollers.HyperV.Settings
{
    [Serializable]
    [DataContract(Name = "HyperVInventorySettings", Namespace = "http://schemas.valtemex.com/2008/Orion")]
    [SuppressMessage("Microsoft.Serialization", "CA2237:MarkISerializableTypesWithSerializable", Justification="Derived from serializable object")]
    public class HyperVInventorySettings : InventorySettingsBase
    {
    }
}
