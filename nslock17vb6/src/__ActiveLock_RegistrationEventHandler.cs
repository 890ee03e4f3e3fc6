/*
 * Handler for Registration, which may change WasSuccessful in place.
 */
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [ComVisible(false)]
  public delegate void __ActiveLock_RegistrationEventHandler([In, Out] ref bool WasSuccessful);
}
