/*
 * The managed event interface over __ActiveLock; the event provider advises a sink helper on the
 * control's connection point for each handler added.
 */
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [ComEventInterface(typeof(__ActiveLock), typeof(__ActiveLock_EventProvider))]
  [ComVisible(false)]
  public interface __ActiveLock_Event {
    event __ActiveLock_InvalidDateEventHandler InvalidDate;
    event __ActiveLock_TransferenceEventHandler Transference;
    event __ActiveLock_RegistrationEventHandler Registration;
  }
}
