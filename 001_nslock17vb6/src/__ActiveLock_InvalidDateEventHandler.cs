/*
 * Handler type for the parameterless InvalidDate event.
 */
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [TypeLibType(TypeLibTypeFlags.FHidden)]
  [ComVisible(false)]
  public delegate void __ActiveLock_InvalidDateEventHandler();
}
