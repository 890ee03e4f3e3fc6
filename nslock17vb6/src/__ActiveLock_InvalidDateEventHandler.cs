/*
 * Handler type for the parameterless InvalidDate event.
 */
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [ComVisible(false)]
  public delegate void __ActiveLock_InvalidDateEventHandler();
}
