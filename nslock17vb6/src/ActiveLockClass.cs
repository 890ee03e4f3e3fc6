/*
 * Declares the licensing control as a creatable COM class whose methods dispatch straight into the
 * control, and its Guid is the class id used to create an instance. ComSourceInterfaces names
 * __ActiveLock as the event source, which gives the class its InvalidDate, Transference and
 * Registration events.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  [ComSourceInterfaces("nslock17vb6.__ActiveLock\0\0")]
  [ClassInterface(ClassInterfaceType.None)]
  [TypeLibType(TypeLibTypeFlags.FControl)]
  [Guid("ADD1086A-09E4-49C7-969E-851CB9C5639D")]
  [ComImport]
  public class ActiveLockClass : _ActiveLock, ActiveLock, __ActiveLock_Event {
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    public extern virtual void _VtblGap7_482();

    public virtual extern event __ActiveLock_InvalidDateEventHandler InvalidDate;
    public virtual extern event __ActiveLock_TransferenceEventHandler Transference;
    public virtual extern event __ActiveLock_RegistrationEventHandler Registration;

    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1610809361)]
    public extern virtual void Reset();

    /// <summary>
    /// Strings pass as BSTR in both directions, so the control may replace the caller's value in
    /// Transfer and Register.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1610809362)]
    public extern virtual void Transfer([MarshalAs(UnmanagedType.BStr), In, Out] ref string OtherSoftwareCode);

    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [DispId(1610809363)]
    public extern virtual void Register([MarshalAs(UnmanagedType.BStr), In, Out] ref string LiberationKey);

    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
    [TypeLibFunc(TypeLibFuncFlags.FHidden)]
    [DispId(-552)]
    public extern virtual void About();
  }
}
