/*
 * Handler for Transference; WasSuccessful and LiberationKey pass by reference in both directions.
 */
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [ComVisible(false)]
  public delegate void __ActiveLock_TransferenceEventHandler([In, Out] ref bool WasSuccessful, [MarshalAs(UnmanagedType.BStr), In, Out] ref string LiberationKey);
}
