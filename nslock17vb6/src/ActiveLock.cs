/*
 * The coclass interface of the licensing control: the dual interface plus its events, created as
 * ActiveLockClass.
 */
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [Guid("8B05AA4E-A189-4B22-AB2B-928B5DFB9365")]
  [CoClass(typeof(ActiveLockClass))]
  [ComImport]
  public interface ActiveLock : _ActiveLock, __ActiveLock_Event {
  }
}
