/*
 * Marks an endpoint as Hyper-V capable; the feature carries nothing beyond its element name.
 */
namespace ValteMex.VIM.DiscoveryPlugin.Model
{
    using ValteMex.Orion.Discovery.Contract.Features;

    public class DiscoveredHyperVFeature : DiscoveredFeatureBase
    {
        public override string ElementName
        {
            get { return "VIM.HyperV"; }
        }
    }
}
