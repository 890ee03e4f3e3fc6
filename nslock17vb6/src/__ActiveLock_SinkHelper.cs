/*
 * Forwards the control's outgoing __ActiveLock calls to managed delegates. The event provider
 * creates one instance per subscription, sets just one of the three delegate fields and stores the
 * cookie from advising. Every advised sink receives every event, so calls for the other two events
 * find a null delegate and do nothing.
 */
namespace nslock17vb6 {
  [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
  public sealed class __ActiveLock_SinkHelper : __ActiveLock {
    public __ActiveLock_InvalidDateEventHandler m_InvalidDateDelegate;
    public __ActiveLock_TransferenceEventHandler m_TransferenceDelegate;
    public __ActiveLock_RegistrationEventHandler m_RegistrationDelegate;
    /// <summary>
    /// Cookie returned by Advise; Unadvise needs it to detach this sink.
    /// </summary>
    public int m_dwCookie;
    public void InvalidDate() {
      if (m_InvalidDateDelegate != null)
      {
        m_InvalidDateDelegate();
        return;
      }
    }

    public void Transference(ref bool wasSuccessful, ref string liberationKey) {
      if (m_TransferenceDelegate != null)
      {
        m_TransferenceDelegate(ref wasSuccessful, ref liberationKey);
        return;
      }
    }

    public void Registration(ref bool wasSuccessful) {
      if (m_RegistrationDelegate != null)
      {
        m_RegistrationDelegate(ref wasSuccessful);
        return;
      }
    }

    internal __ActiveLock_SinkHelper() {
      m_dwCookie = 0;
      m_InvalidDateDelegate = null;
      m_TransferenceDelegate = null;
      m_RegistrationDelegate = null;
    }
  }
}
