/*
 * Turns subscriptions to the control's three events into COM connection-point advisories. The
 * constructor only stores the control as a connection-point container. The first add calls Init,
 * which looks up the connection point and creates the sink list. Each add advises a new sink
 * helper carrying the handler. Each remove unadvises the first sink holding an equal handler, and
 * when that was the only sink of any kind, it releases the connection point so the next add starts
 * over. Every accessor locks on the provider itself.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;

namespace nslock17vb6 {
  internal sealed partial class __ActiveLock_EventProvider : __ActiveLock_Event, IDisposable {
    private UCOMIConnectionPointContainer m_ConnectionPointContainer;
    /// <summary>
    /// Holds the sink helpers for all three events together, so its count decides when the
    /// connection point is released.
    /// </summary>
    private ArrayList m_aEventSinkHelpers;
    /// <summary>
    /// Null until the first add, and null again after the last sink is removed; add uses that null
    /// as its cue to call Init.
    /// </summary>
    private UCOMIConnectionPoint m_ConnectionPoint;
    /// <summary>
    /// Builds the interface id from the 16 bytes below, asks the container for the matching
    /// connection point and starts an empty sink list. It is called only with the lock held.
    /// </summary>
    private void Init() {
      UCOMIConnectionPoint connectionPoint = null;
      Guid iid;
      byte[] numArray = new byte[16];
      numArray[0] = (byte) 156;
      numArray[1] = (byte) 6;
      numArray[2] = (byte) 19;
      numArray[3] = (byte) 18;
      numArray[4] = (byte) 140;
      numArray[5] = (byte) 46;
      numArray[6] = (byte) 8;
      numArray[7] = (byte) 77;
      numArray[8] = (byte) 190;
      numArray[9] = (byte) 195;
      numArray[10] = (byte) 57;
      numArray[11] = (byte) 170;
      numArray[12] = (byte) 212;
      numArray[13] = (byte) 213;
      numArray[14] = (byte) 104;
      numArray[15] = (byte) 248;
      iid = new Guid(numArray);
      m_ConnectionPointContainer.FindConnectionPoint(ref iid, out connectionPoint);
      m_ConnectionPoint = connectionPoint;
      m_aEventSinkHelpers = new ArrayList();
    }

    public event __ActiveLock_InvalidDateEventHandler InvalidDate {
      add {
        int num = 0;
        // Locking on the provider serializes adds and removes of all events, so Init runs once and
        // the list never changes concurrently.
        System.Threading.Monitor.Enter(this);
        try
        {
          if (m_ConnectionPoint == null)
            Init();
          __ActiveLock_SinkHelper lockSinkHelper = new __ActiveLock_SinkHelper();
          // Advise hands the sink to the control and returns the cookie. The delegate is set
          // afterwards, so an event arriving in between is dropped by the sink's null check.
          m_ConnectionPoint.Advise(lockSinkHelper, out num);
          lockSinkHelper.m_dwCookie = num;
          lockSinkHelper.m_InvalidDateDelegate = value;
          m_aEventSinkHelpers.Add(lockSinkHelper);
        }
        finally
        {
          System.Threading.Monitor.Exit(this);
        }
      }
      remove {
        System.Threading.Monitor.Enter(this);
        try
        {
          // The count is taken before removal, so count > 1 below means sinks for some event
          // remain. For example, with one InvalidDate and one Registration handler, removing the
          // first leaves the connection open; removing the second then sees count 1 and releases
          // it.
          int count = m_aEventSinkHelpers.Count;
          int index = 0;
          if (0 < count)
          {
            while (true)
            {
              __ActiveLock_SinkHelper lockSinkHelper = (__ActiveLock_SinkHelper) m_aEventSinkHelpers[index];
              // Delegate equality compares target and method, so only the first sink with an equal
              // handler is removed; duplicate subscriptions each need their own remove.
              if (lockSinkHelper.m_InvalidDateDelegate != null && lockSinkHelper.m_InvalidDateDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(index);
                m_ConnectionPoint.Unadvise(lockSinkHelper.m_dwCookie);
                if (count > 1)
                  break;
                // The last sink is gone: release the COM connection point and drop the list so the
                // next add calls Init again.
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
                break;
              }
              ++index;
              if (index >= count)
                break;
            }
          }
        }
        finally
        {
          System.Threading.Monitor.Exit(this);
        }
      }
    }

    /// <summary>
    /// Same pattern as InvalidDate, with the handler stored in the sink's Transference field.
    /// </summary>
    public event __ActiveLock_TransferenceEventHandler Transference {
      add {
        int num = 0;
        System.Threading.Monitor.Enter(this);
        try
        {
          if (m_ConnectionPoint == null)
            Init();
          __ActiveLock_SinkHelper lockSinkHelper = new __ActiveLock_SinkHelper();
          m_ConnectionPoint.Advise(lockSinkHelper, out num);
          lockSinkHelper.m_dwCookie = num;
          lockSinkHelper.m_TransferenceDelegate = value;
          m_aEventSinkHelpers.Add(lockSinkHelper);
        }
        finally
        {
          System.Threading.Monitor.Exit(this);
        }
      }
      remove {
        System.Threading.Monitor.Enter(this);
        try
        {
          int count = m_aEventSinkHelpers.Count;
          int index = 0;
          if (0 < count)
          {
            while (true)
            {
              __ActiveLock_SinkHelper lockSinkHelper = (__ActiveLock_SinkHelper) m_aEventSinkHelpers[index];
              if (lockSinkHelper.m_TransferenceDelegate != null && lockSinkHelper.m_TransferenceDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(index);
                m_ConnectionPoint.Unadvise(lockSinkHelper.m_dwCookie);
                if (count > 1)
                  break;
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
                break;
              }
              ++index;
              if (index >= count)
                break;
            }
          }
        }
        finally
        {
          System.Threading.Monitor.Exit(this);
        }
      }
    }

    public event __ActiveLock_RegistrationEventHandler Registration {
      add {
        int num = 0;
        System.Threading.Monitor.Enter(this);
        try
        {
          if (m_ConnectionPoint == null)
            Init();
          __ActiveLock_SinkHelper lockSinkHelper = new __ActiveLock_SinkHelper();
          m_ConnectionPoint.Advise(lockSinkHelper, out num);
          lockSinkHelper.m_dwCookie = num;
          lockSinkHelper.m_RegistrationDelegate = value;
          m_aEventSinkHelpers.Add(lockSinkHelper);
        }
        finally
        {
          System.Threading.Monitor.Exit(this);
        }
      }
      remove {
        System.Threading.Monitor.Enter(this);
        try
        {
          int count = m_aEventSinkHelpers.Count;
          int index = 0;
          if (0 < count)
          {
            while (true)
            {
              __ActiveLock_SinkHelper lockSinkHelper = (__ActiveLock_SinkHelper) m_aEventSinkHelpers[index];
              if (lockSinkHelper.m_RegistrationDelegate != null && lockSinkHelper.m_RegistrationDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(index);
                m_ConnectionPoint.Unadvise(lockSinkHelper.m_dwCookie);
                if (count > 1)
                  break;
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
                break;
              }
              ++index;
              if (index >= count)
                break;
            }
          }
        }
        finally
        {
          System.Threading.Monitor.Exit(this);
        }
      }
    }

    /// <summary>
    /// The argument must implement the connection-point container interface, or the cast throws
    /// InvalidCastException. No connection is made until the first add.
    /// </summary>
    public __ActiveLock_EventProvider(object _ConnectionPointContainer) {
      m_ConnectionPointContainer = (UCOMIConnectionPointContainer) _ConnectionPointContainer;
    }

    public void Dispose() {
      // Runs the finalizer inherited from object through reflection, then tells the garbage
      // collector not to finalize this instance.
      typeof(object).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
      GC.SuppressFinalize(this);
    }
  }
}
