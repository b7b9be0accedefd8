namespace VimApi {
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name = "VimBinding", Namespace = "urn:vim25")]
    public partial class VimService : System.Web.Services.Protocols.SoapHttpClientProtocol {

        private HostRemoveVFlashResourceCompletedEventHandler HostRemoveVFlashResourceCompletedEvent;

        private HostConfigVFlashCacheCompletedEventHandler HostConfigVFlashCacheCompletedEvent;

        private HostGetVFlashModuleDefaultConfigCompletedEventHandler HostGetVFlashModuleDefaultConfigCompletedEvent;

        private UpdateIpConfigCompletedEventHandler UpdateIpConfigCompletedEvent;

        private SelectVnicCompletedEventHandler SelectVnicCompletedEvent;

        private DeselectVnicCompletedEventHandler DeselectVnicCompletedEvent;

        private QueryNetConfigCompletedEventHandler QueryNetConfigCompletedEvent;

        private SelectVnicForNicTypeCompletedEventHandler SelectVnicForNicTypeCompletedEvent;

        private DeselectVnicForNicTypeCompletedEventHandler DeselectVnicForNicTypeCompletedEvent;

        private QueryCmmdsCompletedEventHandler QueryCmmdsCompletedEvent;

        private QueryPhysicalVsanDisksCompletedEventHandler QueryPhysicalVsanDisksCompletedEvent;

        private QueryVsanObjectsCompletedEventHandler QueryVsanObjectsCompletedEvent;

        private QueryObjectsOnPhysicalVsanDiskCompletedEventHandler QueryObjectsOnPhysicalVsanDiskCompletedEvent;

        private AbdicateDomOwnershipCompletedEventHandler AbdicateDomOwnershipCompletedEvent;

        private QueryVsanStatisticsCompletedEventHandler QueryVsanStatisticsCompletedEvent;

        private ReconfigureDomObjectCompletedEventHandler ReconfigureDomObjectCompletedEvent;

        private QuerySyncingVsanObjectsCompletedEventHandler QuerySyncingVsanObjectsCompletedEvent;

        private RunVsanPhysicalDiskDiagnosticsCompletedEventHandler RunVsanPhysicalDiskDiagnosticsCompletedEvent;

        private GetVsanObjExtAttrsCompletedEventHandler GetVsanObjExtAttrsCompletedEvent;

        private ReconfigurationSatisfiableCompletedEventHandler ReconfigurationSatisfiableCompletedEvent;

        private CanProvisionObjectsCompletedEventHandler CanProvisionObjectsCompletedEvent;

        private DeleteVsanObjectsCompletedEventHandler DeleteVsanObjectsCompletedEvent;

        private UpgradeVsanObjectsCompletedEventHandler UpgradeVsanObjectsCompletedEvent;

        private QueryVsanObjectUuidsByFilterCompletedEventHandler QueryVsanObjectUuidsByFilterCompletedEvent;

        private QueryDisksForVsanCompletedEventHandler QueryDisksForVsanCompletedEvent;

        private AddDisks_TaskCompletedEventHandler AddDisks_TaskCompletedEvent;

        /// <remarks/>
        public event HostRemoveVFlashResourceCompletedEventHandler HostRemoveVFlashResourceCompleted {
            add { this.HostRemoveVFlashResourceCompletedEvent += value; }
            remove { this.HostRemoveVFlashResourceCompletedEvent -= value; }
        }

        /// <remarks/>
        public event HostConfigVFlashCacheCompletedEventHandler HostConfigVFlashCacheCompleted {
            add { this.HostConfigVFlashCacheCompletedEvent += value; }
            remove { this.HostConfigVFlashCacheCompletedEvent -= value; }
        }

        /// <remarks/>
        public event HostGetVFlashModuleDefaultConfigCompletedEventHandler HostGetVFlashModuleDefaultConfigCompleted {
            add { this.HostGetVFlashModuleDefaultConfigCompletedEvent += value; }
            remove { this.HostGetVFlashModuleDefaultConfigCompletedEvent -= value; }
        }

        /// <remarks/>
        public event UpdateIpConfigCompletedEventHandler UpdateIpConfigCompleted {
            add { this.UpdateIpConfigCompletedEvent += value; }
            remove { this.UpdateIpConfigCompletedEvent -= value; }
        }

        /// <remarks/>
        public event SelectVnicCompletedEventHandler SelectVnicCompleted {
            add { this.SelectVnicCompletedEvent += value; }
            remove { this.SelectVnicCompletedEvent -= value; }
        }

        /// <remarks/>
        public event DeselectVnicCompletedEventHandler DeselectVnicCompleted {
            add { this.DeselectVnicCompletedEvent += value; }
            remove { this.DeselectVnicCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryNetConfigCompletedEventHandler QueryNetConfigCompleted {
            add { this.QueryNetConfigCompletedEvent += value; }
            remove { this.QueryNetConfigCompletedEvent -= value; }
        }

        /// <remarks/>
        public event SelectVnicForNicTypeCompletedEventHandler SelectVnicForNicTypeCompleted {
            add { this.SelectVnicForNicTypeCompletedEvent += value; }
            remove { this.SelectVnicForNicTypeCompletedEvent -= value; }
        }

        /// <remarks/>
        public event DeselectVnicForNicTypeCompletedEventHandler DeselectVnicForNicTypeCompleted {
            add { this.DeselectVnicForNicTypeCompletedEvent += value; }
            remove { this.DeselectVnicForNicTypeCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryCmmdsCompletedEventHandler QueryCmmdsCompleted {
            add { this.QueryCmmdsCompletedEvent += value; }
            remove { this.QueryCmmdsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryPhysicalVsanDisksCompletedEventHandler QueryPhysicalVsanDisksCompleted {
            add { this.QueryPhysicalVsanDisksCompletedEvent += value; }
            remove { this.QueryPhysicalVsanDisksCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryVsanObjectsCompletedEventHandler QueryVsanObjectsCompleted {
            add { this.QueryVsanObjectsCompletedEvent += value; }
            remove { this.QueryVsanObjectsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryObjectsOnPhysicalVsanDiskCompletedEventHandler QueryObjectsOnPhysicalVsanDiskCompleted {
            add { this.QueryObjectsOnPhysicalVsanDiskCompletedEvent += value; }
            remove { this.QueryObjectsOnPhysicalVsanDiskCompletedEvent -= value; }
        }

        /// <remarks/>
        public event AbdicateDomOwnershipCompletedEventHandler AbdicateDomOwnershipCompleted {
            add { this.AbdicateDomOwnershipCompletedEvent += value; }
            remove { this.AbdicateDomOwnershipCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryVsanStatisticsCompletedEventHandler QueryVsanStatisticsCompleted {
            add { this.QueryVsanStatisticsCompletedEvent += value; }
            remove { this.QueryVsanStatisticsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event ReconfigureDomObjectCompletedEventHandler ReconfigureDomObjectCompleted {
            add { this.ReconfigureDomObjectCompletedEvent += value; }
            remove { this.ReconfigureDomObjectCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QuerySyncingVsanObjectsCompletedEventHandler QuerySyncingVsanObjectsCompleted {
            add { this.QuerySyncingVsanObjectsCompletedEvent += value; }
            remove { this.QuerySyncingVsanObjectsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event RunVsanPhysicalDiskDiagnosticsCompletedEventHandler RunVsanPhysicalDiskDiagnosticsCompleted {
            add { this.RunVsanPhysicalDiskDiagnosticsCompletedEvent += value; }
            remove { this.RunVsanPhysicalDiskDiagnosticsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event GetVsanObjExtAttrsCompletedEventHandler GetVsanObjExtAttrsCompleted {
            add { this.GetVsanObjExtAttrsCompletedEvent += value; }
            remove { this.GetVsanObjExtAttrsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event ReconfigurationSatisfiableCompletedEventHandler ReconfigurationSatisfiableCompleted {
            add { this.ReconfigurationSatisfiableCompletedEvent += value; }
            remove { this.ReconfigurationSatisfiableCompletedEvent -= value; }
        }

        /// <remarks/>
        public event CanProvisionObjectsCompletedEventHandler CanProvisionObjectsCompleted {
            add { this.CanProvisionObjectsCompletedEvent += value; }
            remove { this.CanProvisionObjectsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event DeleteVsanObjectsCompletedEventHandler DeleteVsanObjectsCompleted {
            add { this.DeleteVsanObjectsCompletedEvent += value; }
            remove { this.DeleteVsanObjectsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event UpgradeVsanObjectsCompletedEventHandler UpgradeVsanObjectsCompleted {
            add { this.UpgradeVsanObjectsCompletedEvent += value; }
            remove { this.UpgradeVsanObjectsCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryVsanObjectUuidsByFilterCompletedEventHandler QueryVsanObjectUuidsByFilterCompleted {
            add { this.QueryVsanObjectUuidsByFilterCompletedEvent += value; }
            remove { this.QueryVsanObjectUuidsByFilterCompletedEvent -= value; }
        }

        /// <remarks/>
        public event QueryDisksForVsanCompletedEventHandler QueryDisksForVsanCompleted {
            add { this.QueryDisksForVsanCompletedEvent += value; }
            remove { this.QueryDisksForVsanCompletedEvent -= value; }
        }

        /// <remarks/>
        public event AddDisks_TaskCompletedEventHandler AddDisks_TaskCompleted {
            add { this.AddDisks_TaskCompletedEvent += value; }
            remove { this.AddDisks_TaskCompletedEvent -= value; }
        }
    }
}
