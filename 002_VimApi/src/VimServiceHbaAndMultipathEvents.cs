/*
 * Adds public events to the VimService SOAP client, each named after an operation such as
 * RescanHba, UpdateInternetScsiName, EnableMultipathPath or DetachScsiLun. Each event is backed by
 * a delegate field with the same name plus an Event suffix. Every add and remove accessor updates
 * its field without a lock: it reads the current delegate, builds a new combined or reduced
 * delegate from that snapshot, and publishes it with Interlocked.CompareExchange. It loops
 * whenever the field changed in the meantime. Each event has its own field, so subscribing to one
 * event never contends with another. These accessors only change subscriptions and never invoke
 * the handlers.
 */
namespace VimApi {
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.Web.Services;
    
    
    public partial class VimService : System.Web.Services.Protocols.SoapHttpClientProtocol {

        /// <summary>
        /// Subscription point for ResolveMultipleUnresolvedVmfsVolumes_TaskCompleted, stored in
        /// ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEvent. A null field there means the
        /// event has no handlers, and otherwise the field holds one multicast delegate.
        /// </summary>
        public event ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompleted {
            // Adds value by computing a new invocation list and swapping it in atomically, so
            // other threads that read the field see either the old list or the new one.
            add {
                // The field is read once before the loop. After a failed exchange the loop reuses
                // the value CompareExchange returned instead of reading the field again.
                ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler current = this.ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEvent;
                ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler snapshot;
                do {
                    // snapshot is both the list the new delegate is built from and the value the
                    // field must still hold for the write to take effect.
                    snapshot = current;
                    // Combine never changes snapshot. It returns a new delegate whose list is
                    // snapshot's handlers followed by value's. For example, null plus H gives just
                    // H, and [A] plus H gives [A, H].
                    ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler updated = ((ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // CompareExchange stores updated only if the field still references snapshot.
                    // In every case it returns what the field held, and that return value becomes
                    // current for the loop test.
                    current = System.Threading.Interlocked.CompareExchange(ref this.ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            // Unsubscribes value using the same read, compute and exchange cycle as add, with
            // Delegate.Remove in place of Combine.
            remove {
                ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler current = this.ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEvent;
                ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Remove drops the last occurrence of value from snapshot. For example, [A, B,
                    // A] minus A gives [A, B]. Removing an absent C returns the same list, and
                    // removing the only handler yields null.
                    ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler updated = ((ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    // If another thread subscribed between the read and this call, the exchange
                    // leaves the field alone and returns the newer list, so the next pass
                    // recomputes the removal from it.
                    current = System.Threading.Interlocked.CompareExchange(ref this.ResolveMultipleUnresolvedVmfsVolumesEx_TaskCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Completion event for UnmountForceMountedVmfsVolume. Its handlers live in
        /// UnmountForceMountedVmfsVolumeCompletedEvent.
        /// </summary>
        public event UnmountForceMountedVmfsVolumeCompletedEventHandler UnmountForceMountedVmfsVolumeCompleted {
            add {
                UnmountForceMountedVmfsVolumeCompletedEventHandler current = this.UnmountForceMountedVmfsVolumeCompletedEvent;
                UnmountForceMountedVmfsVolumeCompletedEventHandler snapshot;
                // Worked race: threads T1 and T2 both read null and try to add A and B. T2's
                // exchange lands first and stores B. T1's exchange then finds B instead of null,
                // so it fails and returns B. T1 loops with snapshot B and stores [B, A].
                do {
                    snapshot = current;
                    // A multicast delegate invokes its list in order, so a handler added here runs
                    // after every handler already present in snapshot.
                    UnmountForceMountedVmfsVolumeCompletedEventHandler updated = ((UnmountForceMountedVmfsVolumeCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UnmountForceMountedVmfsVolumeCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                // As in add, the starting value comes from a single read, and later passes start
                // from whatever the failed exchange reported.
                UnmountForceMountedVmfsVolumeCompletedEventHandler current = this.UnmountForceMountedVmfsVolumeCompletedEvent;
                UnmountForceMountedVmfsVolumeCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Unsubscribing a handler that was never added leaves the list as it was.
                    // Remove hands back snapshot itself, so the exchange just rewrites the same
                    // delegate.
                    UnmountForceMountedVmfsVolumeCompletedEventHandler updated = ((UnmountForceMountedVmfsVolumeCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UnmountForceMountedVmfsVolumeCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for RescanHba completion, kept in RescanHbaCompletedEvent.
        /// </summary>
        public event RescanHbaCompletedEventHandler RescanHbaCompleted {
            add {
                RescanHbaCompletedEventHandler current = this.RescanHbaCompletedEvent;
                RescanHbaCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Adding the same handler twice is allowed: [H] plus H becomes [H, H], and H
                    // then runs twice each time the list is invoked.
                    RescanHbaCompletedEventHandler updated = ((RescanHbaCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The ref argument points CompareExchange straight at the field, so the
                    // comparison and the store happen as one atomic step.
                    current = System.Threading.Interlocked.CompareExchange(ref this.RescanHbaCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                // Remove mirrors add: there is one read here, then the loop retries from the value
                // returned by each failed exchange.
                RescanHbaCompletedEventHandler current = this.RescanHbaCompletedEvent;
                RescanHbaCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Starting from [H, H], one removal leaves [H]. A second removal leaves null,
                    // which marks the event as having no subscribers again.
                    RescanHbaCompletedEventHandler updated = ((RescanHbaCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.RescanHbaCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for RescanAllHba completion, kept in RescanAllHbaCompletedEvent.
        /// </summary>
        public event RescanAllHbaCompletedEventHandler RescanAllHbaCompleted {
            add {
                // current serves as loop state. It first holds the field's value at entry, then
                // the value found by each failed exchange.
                RescanAllHbaCompletedEventHandler current = this.RescanAllHbaCompletedEvent;
                RescanAllHbaCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Passing null as value makes Combine return snapshot. Adding null therefore
                    // changes nothing, and the exchange succeeds at once unless another thread
                    // wrote first.
                    RescanAllHbaCompletedEventHandler updated = ((RescanAllHbaCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.RescanAllHbaCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                // Remove follows the same single-read, retry-on-change scheme, with no lock held
                // at any point.
                RescanAllHbaCompletedEventHandler current = this.RescanAllHbaCompletedEvent;
                RescanAllHbaCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // A null value given to Remove returns snapshot unchanged, so unsubscribing
                    // null is a no-op.
                    RescanAllHbaCompletedEventHandler updated = ((RescanAllHbaCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.RescanAllHbaCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateSoftwareInternetScsiEnabled completion, kept in
        /// UpdateSoftwareInternetScsiEnabledCompletedEvent.
        /// </summary>
        public event UpdateSoftwareInternetScsiEnabledCompletedEventHandler UpdateSoftwareInternetScsiEnabledCompleted {
            add {
                UpdateSoftwareInternetScsiEnabledCompletedEventHandler current = this.UpdateSoftwareInternetScsiEnabledCompletedEvent;
                UpdateSoftwareInternetScsiEnabledCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // A multicast value with its own list, say [X, Y], is appended whole: [A] plus
                    // it gives [A, X, Y].
                    UpdateSoftwareInternetScsiEnabledCompletedEventHandler updated = ((UpdateSoftwareInternetScsiEnabledCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // No lock is taken, so a subscriber never blocks. Under contention a thread
                    // may run the loop more than once, and each pass costs a fresh Combine.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateSoftwareInternetScsiEnabledCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateSoftwareInternetScsiEnabledCompletedEventHandler current = this.UpdateSoftwareInternetScsiEnabledCompletedEvent;
                UpdateSoftwareInternetScsiEnabledCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing [X, Y] from [A, X, Y] works only when X and Y sit side by side in
                    // that order. From [X, A, Y] the same call finds no match and returns the list
                    // unchanged.
                    UpdateSoftwareInternetScsiEnabledCompletedEventHandler updated = ((UpdateSoftwareInternetScsiEnabledCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    // A failed exchange here means the list changed after snapshot was taken, so
                    // the removal is recomputed against the newer list.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateSoftwareInternetScsiEnabledCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiDiscoveryProperties completion, kept in
        /// UpdateInternetScsiDiscoveryPropertiesCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler UpdateInternetScsiDiscoveryPropertiesCompleted {
            add {
                // Copying the field into a local first means Combine works on one fixed list even
                // if the field changes while it runs.
                UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler current = this.UpdateInternetScsiDiscoveryPropertiesCompletedEvent;
                UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler updated = ((UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // On success the field now references updated and the returned value equals
                    // snapshot, which ends the loop.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiDiscoveryPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                // Unsubscribing starts from the same one-time read of the field as subscribing.
                UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler current = this.UpdateInternetScsiDiscoveryPropertiesCompletedEvent;
                UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Remove with a null snapshot returns null, so unsubscribing from an event
                    // with no handlers changes nothing.
                    UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler updated = ((UpdateInternetScsiDiscoveryPropertiesCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiDiscoveryPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiAuthenticationProperties completion, kept in
        /// UpdateInternetScsiAuthenticationPropertiesCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler UpdateInternetScsiAuthenticationPropertiesCompleted {
            add {
                UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler current = this.UpdateInternetScsiAuthenticationPropertiesCompletedEvent;
                UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // The cast back to the event's own handler type is needed because Combine is
                    // declared to return the base Delegate type.
                    UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler updated = ((UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // Suppose another thread removed B, turning [A, B] into [A], after this thread
                    // took snapshot [A, B]. This exchange then finds [A] and fails, and the retry
                    // builds [A, C] rather than restoring B.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiAuthenticationPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler current = this.UpdateInternetScsiAuthenticationPropertiesCompletedEvent;
                UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Remove is also typed to return Delegate, hence the same cast before the
                    // result can be stored.
                    UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler updated = ((UpdateInternetScsiAuthenticationPropertiesCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiAuthenticationPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiDigestProperties completion, kept in
        /// UpdateInternetScsiDigestPropertiesCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiDigestPropertiesCompletedEventHandler UpdateInternetScsiDigestPropertiesCompleted {
            add {
                UpdateInternetScsiDigestPropertiesCompletedEventHandler current = this.UpdateInternetScsiDigestPropertiesCompletedEvent;
                UpdateInternetScsiDigestPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Each pass builds a new delegate from scratch. A lost race discards that
                    // object, and the next pass combines again from the newer list.
                    UpdateInternetScsiDigestPropertiesCompletedEventHandler updated = ((UpdateInternetScsiDigestPropertiesCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The field is only written when it still matches snapshot, so a stale
                    // combined list is never stored.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiDigestPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateInternetScsiDigestPropertiesCompletedEventHandler current = this.UpdateInternetScsiDigestPropertiesCompletedEvent;
                UpdateInternetScsiDigestPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Two threads removing different handlers from [A, B] both succeed in turn.
                    // Say T1 stores [B]. T2, holding snapshot [A, B], computes [A], fails, retries
                    // from [B], and stores null.
                    UpdateInternetScsiDigestPropertiesCompletedEventHandler updated = ((UpdateInternetScsiDigestPropertiesCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    // The retry condition compares current with snapshot, exactly as in the add
                    // accessor above.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiDigestPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiAdvancedOptions completion, kept in
        /// UpdateInternetScsiAdvancedOptionsCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiAdvancedOptionsCompletedEventHandler UpdateInternetScsiAdvancedOptionsCompleted {
            add {
                UpdateInternetScsiAdvancedOptionsCompletedEventHandler current = this.UpdateInternetScsiAdvancedOptionsCompletedEvent;
                UpdateInternetScsiAdvancedOptionsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Order of subscription is the order of invocation. With [A] present and then
                    // B and C added, the list becomes [A, B, C].
                    UpdateInternetScsiAdvancedOptionsCompletedEventHandler updated = ((UpdateInternetScsiAdvancedOptionsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The exchange targets only this event's field, so it never contends with
                    // subscriptions to other events of this client.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiAdvancedOptionsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateInternetScsiAdvancedOptionsCompletedEventHandler current = this.UpdateInternetScsiAdvancedOptionsCompletedEvent;
                UpdateInternetScsiAdvancedOptionsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing B from [A, B, C] yields [A, C] and keeps the others' relative
                    // order.
                    UpdateInternetScsiAdvancedOptionsCompletedEventHandler updated = ((UpdateInternetScsiAdvancedOptionsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiAdvancedOptionsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiIPProperties completion, kept in
        /// UpdateInternetScsiIPPropertiesCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiIPPropertiesCompletedEventHandler UpdateInternetScsiIPPropertiesCompleted {
            add {
                UpdateInternetScsiIPPropertiesCompletedEventHandler current = this.UpdateInternetScsiIPPropertiesCompletedEvent;
                UpdateInternetScsiIPPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Combine allocates a new delegate whenever both snapshot and value are
                    // non-null, so repeated subscriptions each produce a new list object.
                    UpdateInternetScsiIPPropertiesCompletedEventHandler updated = ((UpdateInternetScsiIPPropertiesCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // When no other thread interferes, the first exchange succeeds and the loop
                    // body runs exactly once.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiIPPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateInternetScsiIPPropertiesCompletedEventHandler current = this.UpdateInternetScsiIPPropertiesCompletedEvent;
                UpdateInternetScsiIPPropertiesCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing a handler absent from the list returns the same snapshot, so the
                    // exchange succeeds without any change.
                    UpdateInternetScsiIPPropertiesCompletedEventHandler updated = ((UpdateInternetScsiIPPropertiesCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiIPPropertiesCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiName completion, kept in
        /// UpdateInternetScsiNameCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiNameCompletedEventHandler UpdateInternetScsiNameCompleted {
            add {
                UpdateInternetScsiNameCompletedEventHandler current = this.UpdateInternetScsiNameCompletedEvent;
                UpdateInternetScsiNameCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Subscribing H to an empty event takes one pass: Combine(null, H) gives H,
                    // and the exchange swaps null for H.
                    UpdateInternetScsiNameCompletedEventHandler updated = ((UpdateInternetScsiNameCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // A concurrent subscriber that wins first forces a second pass, which appends
                    // H after that subscriber's handler.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiNameCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateInternetScsiNameCompletedEventHandler current = this.UpdateInternetScsiNameCompletedEvent;
                UpdateInternetScsiNameCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Remove picks the last matching occurrence, so from [H, G, H] removing H
                    // leaves [H, G].
                    UpdateInternetScsiNameCompletedEventHandler updated = ((UpdateInternetScsiNameCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiNameCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateInternetScsiAlias completion, kept in
        /// UpdateInternetScsiAliasCompletedEvent.
        /// </summary>
        public event UpdateInternetScsiAliasCompletedEventHandler UpdateInternetScsiAliasCompleted {
            add {
                UpdateInternetScsiAliasCompletedEventHandler current = this.UpdateInternetScsiAliasCompletedEvent;
                UpdateInternetScsiAliasCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // value may itself be a list built elsewhere. Combine flattens it into
                    // snapshot's list instead of nesting it.
                    UpdateInternetScsiAliasCompletedEventHandler updated = ((UpdateInternetScsiAliasCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The value returned by the exchange is always the field's prior content,
                    // whether or not the store happened.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiAliasCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateInternetScsiAliasCompletedEventHandler current = this.UpdateInternetScsiAliasCompletedEvent;
                UpdateInternetScsiAliasCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing the sole handler H from [H] returns null rather than an empty
                    // delegate.
                    UpdateInternetScsiAliasCompletedEventHandler updated = ((UpdateInternetScsiAliasCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateInternetScsiAliasCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for AddInternetScsiSendTargets completion, kept in
        /// AddInternetScsiSendTargetsCompletedEvent.
        /// </summary>
        public event AddInternetScsiSendTargetsCompletedEventHandler AddInternetScsiSendTargetsCompleted {
            add {
                AddInternetScsiSendTargetsCompletedEventHandler current = this.AddInternetScsiSendTargetsCompletedEvent;
                AddInternetScsiSendTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // The new list is built only from snapshot and value, never from a fresh read
                    // of the field, so the built list matches the value it will be compared
                    // against.
                    AddInternetScsiSendTargetsCompletedEventHandler updated = ((AddInternetScsiSendTargetsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // If the field changed in the meantime, updated is dropped and the loop
                    // rebuilds it from the returned list.
                    current = System.Threading.Interlocked.CompareExchange(ref this.AddInternetScsiSendTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                AddInternetScsiSendTargetsCompletedEventHandler current = this.AddInternetScsiSendTargetsCompletedEvent;
                AddInternetScsiSendTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Remove also builds from snapshot alone, keeping the computed list consistent
                    // with the comparand passed to CompareExchange.
                    AddInternetScsiSendTargetsCompletedEventHandler updated = ((AddInternetScsiSendTargetsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.AddInternetScsiSendTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for RemoveInternetScsiSendTargets completion, kept in
        /// RemoveInternetScsiSendTargetsCompletedEvent.
        /// </summary>
        public event RemoveInternetScsiSendTargetsCompletedEventHandler RemoveInternetScsiSendTargetsCompleted {
            add {
                RemoveInternetScsiSendTargetsCompletedEventHandler current = this.RemoveInternetScsiSendTargetsCompletedEvent;
                RemoveInternetScsiSendTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // For example, three subscriptions A, B and C made one after another leave the
                    // field as [A, B, C].
                    RemoveInternetScsiSendTargetsCompletedEventHandler updated = ((RemoveInternetScsiSendTargetsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // Contention only costs extra passes. None of the passes blocks or waits on
                    // another thread.
                    current = System.Threading.Interlocked.CompareExchange(ref this.RemoveInternetScsiSendTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                RemoveInternetScsiSendTargetsCompletedEventHandler current = this.RemoveInternetScsiSendTargetsCompletedEvent;
                RemoveInternetScsiSendTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Unsubscribing B from [A, B, C] stores [A, C]. Unsubscribing B again finds no
                    // match and stores the same [A, C].
                    RemoveInternetScsiSendTargetsCompletedEventHandler updated = ((RemoveInternetScsiSendTargetsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.RemoveInternetScsiSendTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for AddInternetScsiStaticTargets completion, kept in
        /// AddInternetScsiStaticTargetsCompletedEvent.
        /// </summary>
        public event AddInternetScsiStaticTargetsCompletedEventHandler AddInternetScsiStaticTargetsCompleted {
            add {
                AddInternetScsiStaticTargetsCompletedEventHandler current = this.AddInternetScsiStaticTargetsCompletedEvent;
                AddInternetScsiStaticTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Combine with a null value returns snapshot unchanged, so the exchange either
                    // rewrites the same list or, if the field moved, retries.
                    AddInternetScsiStaticTargetsCompletedEventHandler updated = ((AddInternetScsiStaticTargetsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The generic CompareExchange overload applies here because the handler type
                    // is a reference type.
                    current = System.Threading.Interlocked.CompareExchange(ref this.AddInternetScsiStaticTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                AddInternetScsiStaticTargetsCompletedEventHandler current = this.AddInternetScsiStaticTargetsCompletedEvent;
                AddInternetScsiStaticTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing from null returns null, so an unsubscribe that comes before any
                    // subscribe leaves the field empty.
                    AddInternetScsiStaticTargetsCompletedEventHandler updated = ((AddInternetScsiStaticTargetsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.AddInternetScsiStaticTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for RemoveInternetScsiStaticTargets completion, kept in
        /// RemoveInternetScsiStaticTargetsCompletedEvent.
        /// </summary>
        public event RemoveInternetScsiStaticTargetsCompletedEventHandler RemoveInternetScsiStaticTargetsCompleted {
            add {
                RemoveInternetScsiStaticTargetsCompletedEventHandler current = this.RemoveInternetScsiStaticTargetsCompletedEvent;
                RemoveInternetScsiStaticTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Subscribing the same handler from two threads at once yields [H, H] after
                    // both loops finish, because each pass appends to whatever list it finally
                    // sees.
                    RemoveInternetScsiStaticTargetsCompletedEventHandler updated = ((RemoveInternetScsiStaticTargetsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The thread whose exchange fails does not lose its own handler; it appends H
                    // again to the other thread's [H].
                    current = System.Threading.Interlocked.CompareExchange(ref this.RemoveInternetScsiStaticTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                RemoveInternetScsiStaticTargetsCompletedEventHandler current = this.RemoveInternetScsiStaticTargetsCompletedEvent;
                RemoveInternetScsiStaticTargetsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // To remove both copies of a twice-subscribed handler, remove must be called
                    // twice.
                    RemoveInternetScsiStaticTargetsCompletedEventHandler updated = ((RemoveInternetScsiStaticTargetsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.RemoveInternetScsiStaticTargetsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for EnableMultipathPath completion, kept in EnableMultipathPathCompletedEvent.
        /// </summary>
        public event EnableMultipathPathCompletedEventHandler EnableMultipathPathCompleted {
            add {
                EnableMultipathPathCompletedEventHandler current = this.EnableMultipathPathCompletedEvent;
                EnableMultipathPathCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Subscribing to [A, B] with C gives [A, B, C], built as a new object while
                    // [A, B] stays valid for any reader already holding it.
                    EnableMultipathPathCompletedEventHandler updated = ((EnableMultipathPathCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // A reader that captured [A, B] before this store still invokes just A and B.
                    current = System.Threading.Interlocked.CompareExchange(ref this.EnableMultipathPathCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                EnableMultipathPathCompletedEventHandler current = this.EnableMultipathPathCompletedEvent;
                EnableMultipathPathCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removal also creates a new object, so a list already captured by a reader
                    // keeps all its handlers.
                    EnableMultipathPathCompletedEventHandler updated = ((EnableMultipathPathCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.EnableMultipathPathCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for DisableMultipathPath completion, kept in DisableMultipathPathCompletedEvent.
        /// </summary>
        public event DisableMultipathPathCompletedEventHandler DisableMultipathPathCompleted {
            add {
                DisableMultipathPathCompletedEventHandler current = this.DisableMultipathPathCompletedEvent;
                DisableMultipathPathCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Combine(snapshot, value) keeps snapshot's entries first. Swapping the
                    // arguments would put the new handler at the front.
                    DisableMultipathPathCompletedEventHandler updated = ((DisableMultipathPathCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // Success is detected by comparing the returned value with snapshot, not by
                    // reading the field again.
                    current = System.Threading.Interlocked.CompareExchange(ref this.DisableMultipathPathCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                DisableMultipathPathCompletedEventHandler current = this.DisableMultipathPathCompletedEvent;
                DisableMultipathPathCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Remove(snapshot, value) takes entries out of snapshot. The argument order is
                    // what decides which list is reduced.
                    DisableMultipathPathCompletedEventHandler updated = ((DisableMultipathPathCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.DisableMultipathPathCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for SetMultipathLunPolicy completion, kept in SetMultipathLunPolicyCompletedEvent.
        /// </summary>
        public event SetMultipathLunPolicyCompletedEventHandler SetMultipathLunPolicyCompleted {
            add {
                SetMultipathLunPolicyCompletedEventHandler current = this.SetMultipathLunPolicyCompletedEvent;
                SetMultipathLunPolicyCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Any number of handlers may be appended; each add grows the list by the
                    // length of value's list.
                    SetMultipathLunPolicyCompletedEventHandler updated = ((SetMultipathLunPolicyCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // If another thread's exchange keeps landing first, this loop keeps retrying
                    // until its own exchange matches.
                    current = System.Threading.Interlocked.CompareExchange(ref this.SetMultipathLunPolicyCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                SetMultipathLunPolicyCompletedEventHandler current = this.SetMultipathLunPolicyCompletedEvent;
                SetMultipathLunPolicyCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // When value's list is longer than snapshot's, Remove cannot match it and
                    // returns snapshot unchanged.
                    SetMultipathLunPolicyCompletedEventHandler updated = ((SetMultipathLunPolicyCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.SetMultipathLunPolicyCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for QueryPathSelectionPolicyOptions completion, kept in
        /// QueryPathSelectionPolicyOptionsCompletedEvent.
        /// </summary>
        public event QueryPathSelectionPolicyOptionsCompletedEventHandler QueryPathSelectionPolicyOptionsCompleted {
            add {
                QueryPathSelectionPolicyOptionsCompletedEventHandler current = this.QueryPathSelectionPolicyOptionsCompletedEvent;
                QueryPathSelectionPolicyOptionsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Combining null with null gives null, so adding null to an event with no
                    // handlers keeps the field null.
                    QueryPathSelectionPolicyOptionsCompletedEventHandler updated = ((QueryPathSelectionPolicyOptionsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The exchange also succeeds when it writes back the same reference, as long
                    // as the field still held snapshot.
                    current = System.Threading.Interlocked.CompareExchange(ref this.QueryPathSelectionPolicyOptionsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                QueryPathSelectionPolicyOptionsCompletedEventHandler current = this.QueryPathSelectionPolicyOptionsCompletedEvent;
                QueryPathSelectionPolicyOptionsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing from [A] with [A] as value returns null, clearing the event.
                    QueryPathSelectionPolicyOptionsCompletedEventHandler updated = ((QueryPathSelectionPolicyOptionsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.QueryPathSelectionPolicyOptionsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for QueryStorageArrayTypePolicyOptions completion, kept in
        /// QueryStorageArrayTypePolicyOptionsCompletedEvent.
        /// </summary>
        public event QueryStorageArrayTypePolicyOptionsCompletedEventHandler QueryStorageArrayTypePolicyOptionsCompleted {
            add {
                QueryStorageArrayTypePolicyOptionsCompletedEventHandler current = this.QueryStorageArrayTypePolicyOptionsCompletedEvent;
                QueryStorageArrayTypePolicyOptionsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // As in every accessor here, the update is computed without holding any lock
                    // on this client.
                    QueryStorageArrayTypePolicyOptionsCompletedEventHandler updated = ((QueryStorageArrayTypePolicyOptionsCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // CompareExchange decides the winner among racing threads, and each loser
                    // recomputes from the winner's list.
                    current = System.Threading.Interlocked.CompareExchange(ref this.QueryStorageArrayTypePolicyOptionsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                QueryStorageArrayTypePolicyOptionsCompletedEventHandler current = this.QueryStorageArrayTypePolicyOptionsCompletedEvent;
                QueryStorageArrayTypePolicyOptionsCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing [A, B] from [A, B] removes the whole list and returns null.
                    QueryStorageArrayTypePolicyOptionsCompletedEventHandler updated = ((QueryStorageArrayTypePolicyOptionsCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.QueryStorageArrayTypePolicyOptionsCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for UpdateScsiLunDisplayName completion, kept in
        /// UpdateScsiLunDisplayNameCompletedEvent.
        /// </summary>
        public event UpdateScsiLunDisplayNameCompletedEventHandler UpdateScsiLunDisplayNameCompleted {
            add {
                UpdateScsiLunDisplayNameCompletedEventHandler current = this.UpdateScsiLunDisplayNameCompletedEvent;
                UpdateScsiLunDisplayNameCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Appending H to [G] gives [G, H], and G keeps its place as first handler.
                    UpdateScsiLunDisplayNameCompletedEventHandler updated = ((UpdateScsiLunDisplayNameCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // current now holds either snapshot (stored) or a newer list (not stored), and
                    // the loop test tells the two apart.
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateScsiLunDisplayNameCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                UpdateScsiLunDisplayNameCompletedEventHandler current = this.UpdateScsiLunDisplayNameCompletedEvent;
                UpdateScsiLunDisplayNameCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing G from [G, H] gives [H], so H becomes the only handler.
                    UpdateScsiLunDisplayNameCompletedEventHandler updated = ((UpdateScsiLunDisplayNameCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.UpdateScsiLunDisplayNameCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for DetachScsiLun completion, kept in DetachScsiLunCompletedEvent.
        /// </summary>
        public event DetachScsiLunCompletedEventHandler DetachScsiLunCompleted {
            add {
                DetachScsiLunCompletedEventHandler current = this.DetachScsiLunCompletedEvent;
                DetachScsiLunCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Each subscription adds exactly value's handlers; handlers already present
                    // are left in place.
                    DetachScsiLunCompletedEventHandler updated = ((DetachScsiLunCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // The swap touches only DetachScsiLunCompletedEvent, separate from the
                    // DetachScsiLunEx_Task event below.
                    current = System.Threading.Interlocked.CompareExchange(ref this.DetachScsiLunCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                DetachScsiLunCompletedEventHandler current = this.DetachScsiLunCompletedEvent;
                DetachScsiLunCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // An unsubscribe that finds no match still passes through the exchange,
                    // storing the unchanged list.
                    DetachScsiLunCompletedEventHandler updated = ((DetachScsiLunCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.DetachScsiLunCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
        
        /// <summary>
        /// Event for DetachScsiLunEx_Task completion, kept in DetachScsiLunEx_TaskCompletedEvent
        /// and separate from the DetachScsiLun event above.
        /// </summary>
        public event DetachScsiLunEx_TaskCompletedEventHandler DetachScsiLunEx_TaskCompleted {
            add {
                DetachScsiLunEx_TaskCompletedEventHandler current = this.DetachScsiLunEx_TaskCompletedEvent;
                DetachScsiLunEx_TaskCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // For example, with [A] stored and value [B], Combine returns a new [A, B] and
                    // leaves [A] as it was.
                    DetachScsiLunEx_TaskCompletedEventHandler updated = ((DetachScsiLunEx_TaskCompletedEventHandler)(System.Delegate.Combine(snapshot, value)));
                    // If the field no longer references [A], nothing is written and the loop
                    // recombines from the list that was found instead.
                    current = System.Threading.Interlocked.CompareExchange(ref this.DetachScsiLunEx_TaskCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
            remove {
                DetachScsiLunEx_TaskCompletedEventHandler current = this.DetachScsiLunEx_TaskCompletedEvent;
                DetachScsiLunEx_TaskCompletedEventHandler snapshot;
                do {
                    snapshot = current;
                    // Removing A from [A, B] yields [B]. Removing A once more finds no match and
                    // leaves [B].
                    DetachScsiLunEx_TaskCompletedEventHandler updated = ((DetachScsiLunEx_TaskCompletedEventHandler)(System.Delegate.Remove(snapshot, value)));
                    current = System.Threading.Interlocked.CompareExchange(ref this.DetachScsiLunEx_TaskCompletedEvent, updated, snapshot);
                }
                while ((current != snapshot));
            }
        }
    }
}
