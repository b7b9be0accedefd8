namespace ValteMex.VIM.VMware.Util
{
    /// <summary>
    /// General interface for VMware service entities which uses ManagedObjectReference
    /// </summary>
    public interface IVMwManagedObject
    {
        /// <summary>
        /// Unique ID of this managed object
        /// </summary>
        string ObjectID { get; set; }

        /// <summary>
        /// Reference to the parent object (maps to parent ManagedObject property)
        /// </summary>
        Vim25Api.ManagedObjectReference Parent { get; set; }
    }
}
