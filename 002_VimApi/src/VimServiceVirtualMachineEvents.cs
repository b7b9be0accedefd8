/*
 * Extends the VimService SOAP client, a SoapHttpClientProtocol, with public events for virtual
 * machine operations such as reboot, clone, migration, tools handling and fault tolerance; each
 * event has its own delegate type, which fixes the handler signature. Because VimService is
 * partial, these members merge with the rest of the class at compile time, and any other part that
 * names a base class must name this same one.
 */
namespace VimApi {
    using System.Xml.Serialization;
    using System.Web.Services.Protocols;
    using System.Web.Services;


    public partial class VimService : System.Web.Services.Protocols.SoapHttpClientProtocol {

        /// <summary>
        /// Like every event here, this is a field-like event. Its backing delegate is null until a
        /// handler subscribes, so code that raises it must check for null first. The
        /// compiler-generated add and remove accessors are thread-safe.
        /// </summary>
        public event RebootGuestCompletedEventHandler RebootGuestCompleted;

        public event StandbyGuestCompletedEventHandler StandbyGuestCompleted;

        public event AnswerVMCompletedEventHandler AnswerVMCompleted;

        public event CustomizeVM_TaskCompletedEventHandler CustomizeVM_TaskCompleted;

        public event CheckCustomizationSpecCompletedEventHandler CheckCustomizationSpecCompleted;

        public event MigrateVM_TaskCompletedEventHandler MigrateVM_TaskCompleted;

        public event RelocateVM_TaskCompletedEventHandler RelocateVM_TaskCompleted;

        public event CloneVM_TaskCompletedEventHandler CloneVM_TaskCompleted;

        public event ExportVmCompletedEventHandler ExportVmCompleted;

        public event MarkAsTemplateCompletedEventHandler MarkAsTemplateCompleted;

        public event MarkAsVirtualMachineCompletedEventHandler MarkAsVirtualMachineCompleted;

        public event UnregisterVMCompletedEventHandler UnregisterVMCompleted;

        public event ResetGuestInformationCompletedEventHandler ResetGuestInformationCompleted;

        public event MountToolsInstallerCompletedEventHandler MountToolsInstallerCompleted;

        public event UnmountToolsInstallerCompletedEventHandler UnmountToolsInstallerCompleted;

        public event UpgradeTools_TaskCompletedEventHandler UpgradeTools_TaskCompleted;

        public event AcquireMksTicketCompletedEventHandler AcquireMksTicketCompleted;

        public event AcquireTicketCompletedEventHandler AcquireTicketCompleted;

        public event SetScreenResolutionCompletedEventHandler SetScreenResolutionCompleted;

        public event DefragmentAllDisksCompletedEventHandler DefragmentAllDisksCompleted;

        public event CreateSecondaryVM_TaskCompletedEventHandler CreateSecondaryVM_TaskCompleted;

        public event CreateSecondaryVMEx_TaskCompletedEventHandler CreateSecondaryVMEx_TaskCompleted;

        public event TurnOffFaultToleranceForVM_TaskCompletedEventHandler TurnOffFaultToleranceForVM_TaskCompleted;

        public event MakePrimaryVM_TaskCompletedEventHandler MakePrimaryVM_TaskCompleted;

        public event TerminateFaultTolerantVM_TaskCompletedEventHandler TerminateFaultTolerantVM_TaskCompleted;

        public event DisableSecondaryVM_TaskCompletedEventHandler DisableSecondaryVM_TaskCompleted;

        public event EnableSecondaryVM_TaskCompletedEventHandler EnableSecondaryVM_TaskCompleted;
    }
}
