/*
 * Declares a ComputeResource entity whose Parent and Name properties are tagged with the
 * managed-object property names they correspond to.
 */
using ValteMex.VIM.Contract;
using Vim25Api;

namespace ValteMex.VIM.VMware.Util.VMwareEntities
{
    [ClassName("ComputeResource")]
    public class VMwComputeResource : IVMwManagedObject
    {
        public string ObjectID { get; set; }

        [PropertyName("parent")]
        public ManagedObjectReference Parent { get; set; }

        [PropertyName("name")]
        public string Name { get; set; }
    }
}
