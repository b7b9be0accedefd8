/*
 * Maps raw Hyper-V WMI numeric codes to the model's power-state and managed-status values, and
 * extracts an id from a NIC instance id string. All three methods are static and share no state.
 */
using System;
using System.Management;
using ValteMex.Net.WMI;
using ValteMex.VIM.Common;
using ValteMex.VIM.Common.Models;
using ValteMex.Orion.Pollers.Framework;

namespace ValteMex.VIM.Pollers.HyperV.WMI
{
    // Only for Internal Use! May be removed or changed without previous notice!
    internal class HyperVPollerHelper 
    {
        /// <summary>
        /// A listed enabledState decides the result directly, and any other value falls to the
        /// operational status check. Example: enabledState 2 gives PoweredOn, while an unlisted
        /// value with operationalStatusArray {2, 32770} gives Inoperable.
        /// </summary>
        internal static VirtualMachineStateType GetVmPowerState(ushort enabledState, ushort[] operationalStatusArray)
        {
            VirtualMachineStateType powerState = VirtualMachineStateType.Unknown;

            switch (enabledState)
            {
                case 2: powerState = VirtualMachineStateType.PoweredOn;
                    break;
                case 3: powerState = VirtualMachineStateType.PoweredOff;
                    break;
                case 32768: powerState = VirtualMachineStateType.Degraded;
                    break;
                case 32769: powerState = VirtualMachineStateType.Creating;
                    break;
                case 32770: powerState = VirtualMachineStateType.Stopping;
                    break;
                case 32771: powerState = VirtualMachineStateType.Inoperable;
                    break;
                case 32773: powerState = VirtualMachineStateType.Starting;
                    break;
                case 32774: powerState = VirtualMachineStateType.Snapshot;
                    break;
                case 32776: powerState = VirtualMachineStateType.Saving;
                    break;
                case 32777: powerState = VirtualMachineStateType.Deleting;
                    break;
                // Only the second element is checked, and only a value from 32768 to 32774
                // inclusive counts. A null array, a single-element array or an out-of-range value
                // leaves Unknown.
                default: if (operationalStatusArray != null && operationalStatusArray.Length > 1 && operationalStatusArray[1] >= 32768 && operationalStatusArray[1] <= 32774)
                        powerState = VirtualMachineStateType.Inoperable;
                    break;
            }

            return powerState;
        }

        /// <summary>
        /// The operational status is consulted only when healthState is 5. Any other health state
        /// except 20 or 25, and any unlisted operational status, leaves NotManaged. Example: (5, 3)
        /// gives MaintenanceMode, (5, 7) gives NotManaged, and 20 with any status gives
        /// Disconnected.
        /// </summary>
        internal static VimManagedStatus DetermineManagedStatus(ushort healthState, ushort operationalStatus)
        {
            var result = VimManagedStatus.NotManaged;
            switch (healthState)
            {
                case 5: 
                    switch (operationalStatus)
                    {
                        case 2: // OK
                        case 10: // Stopping
                        case 11: // In Service
                        case 15: // Starting
                        result = VimManagedStatus.NotInMaintenance;
                            break;
                        case 5: // Predictive Failure
                        case 3: // Degraded
                            result = VimManagedStatus.MaintenanceMode;
                            break;
                    }
                    break;
                case 20: // Major Failure
                case 25: // Failed
                    result = VimManagedStatus.Disconnected;
                    break;
            }
            return result;
        }

        /// <summary>
        /// Requires exactly one colon, then cuts the part after it at the first backslash. Example:
        /// "X:ABC\DEF" and "X:ABC" both yield "ABC", while "A:B:C" or a string with no colon yields
        /// null.
        /// </summary>
        internal static string ParseVmGuidFromNicInstanceID(string instanceID)
        {
            var array = instanceID.Split(':');
            if (array.Length != 2) return null;

            array = array[1].Split('\\');
            if (array.Length < 1) return null;

            return array[0];
        }
    }
}
