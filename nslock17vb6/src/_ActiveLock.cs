/*
 * Describes the control's dual interface, through which ActiveLockClass's four methods are called;
 * the dispatch ids here must match those on the class.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [Guid("8B05AA4E-A189-4B22-AB2B-928B5DFB9365")]
  [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
  [ComImport]
  public interface _ActiveLock {
    /// <summary>
    /// This placeholder keeps Reset and the later methods at their vtable positions in the dual
    /// interface.
    /// </summary>
    [SpecialName]
    void _VtblGap7_482();

    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1610809361)]
    void Reset();

    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1610809362)]
    void Transfer([MarshalAs(UnmanagedType.BStr), In, Out] ref string OtherSoftwareCode);

    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1610809363)]
    void Register([MarshalAs(UnmanagedType.BStr), In, Out] ref string LiberationKey);

    /// <summary>
    /// -552 is the standard about-box dispatch id, and the method is hidden from type-library
    /// browsers.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [TypeLibFunc(TypeLibFuncFlags.FHidden)]
    [DispId(-552)]
    void About();
  }
}
