/*
 * Describes the control's dispatch-only event interface. The control calls these ids on every
 * advised sink, and the sink helper implements it to reach managed handlers.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
  [Guid("1213069C-2E8C-4D08-BEC3-39AAD4D568F8")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  [ComImport]
  public interface __ActiveLock {
    /// <summary>
    /// The bool and string parameters are in-out, so a handler can change WasSuccessful or
    /// LiberationKey and the control sees the new values.
    /// </summary>
    [TypeLibFunc(TypeLibFuncFlags.FHidden)]
    [DispId(1)]
    [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    void Registration([In, Out] ref bool WasSuccessful);

    [TypeLibFunc(TypeLibFuncFlags.FHidden)]
    [DispId(2)]
    [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    void Transference([In, Out] ref bool WasSuccessful, [MarshalAs(UnmanagedType.BStr), In, Out] ref string LiberationKey);

    [DispId(3)]
    [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    void InvalidDate();
  }
}
