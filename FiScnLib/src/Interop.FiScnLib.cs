/*
 * Connects .NET delegates to a COM event source through a connection point. The constructor keeps
 * the given object as a connection point container. The first add of any handler looks up one
 * connection point and starts a list of sink helpers. Each add then makes its own sink helper,
 * registers it with Advise, records the returned cookie and stores the handler in the one delegate
 * field for that event. Each remove finds the first helper holding that handler, unregisters it by
 * cookie, and when it was the last helper also releases the connection point and drops the list.
 * Dispose unregisters every remaining helper, and all members serialize on the instance's monitor
 * because they share these fields.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;
using System.Threading;

namespace FiScnLib
{

  internal sealed partial class _DFiScnEvents_EventProvider : IDisposable
  {
    /// <summary>
    /// Looks up the connection point for the event interface and creates an empty helper list. The
    /// add methods call this whenever m_ConnectionPoint is null, which covers the first add and any
    /// add after a remove or Dispose released the connection point.
    /// </summary>
    private void Init()
    {
      IConnectionPoint connectionPoint = null;
      // The Guid(byte[]) constructor needs exactly 16 bytes; the resulting interface ID is passed
      // by reference to FindConnectionPoint.
      Guid eventsGuid = new Guid(new byte[] { 82, 245, 61, 56, 104, 181, 102, 78, 153, 198, 138, 187, 238, 149, 21, 55 });
      // ComTypes declares this interface without PreserveSig, so a failing HRESULT throws;
      // m_ConnectionPoint then stays null and the next add tries Init again.
      m_ConnectionPointContainer.FindConnectionPoint(ref eventsGuid, out connectionPoint);
      m_ConnectionPoint = connectionPoint;
      // The list is created only here, so a null list means no connection point is held; every
      // remove method relies on this to return early.
      m_aEventSinkHelpers = new ArrayList();
    }


    /// <summary>
    /// Registers one ScanToDib handler. A new helper carries only this delegate, so one COM
    /// registration exists per added handler.
    /// </summary>
    public void add_ScanToDib(_DFiScnEvents_ScanToDibEventHandler handler)
    {
      // Taking the monitor keeps the null check, Init, Advise and the list update as one step, so
      // two threads cannot both run Init or interleave list changes.
      Monitor.Enter(this);
      try
      {
        // A null connection point means nothing is registered, either before the first add or
        // after the last remove; Init restores both fields.
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        // Advise hands the helper to the COM source and returns the cookie that Unadvise needs
        // later. If Advise throws, the helper is never added to the list, so the list and the
        // registrations stay in step.
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToDibDelegate = handler;
        // Adding the same handler twice makes two helpers and two registrations, so it runs twice
        // per event until it is removed twice.
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        // Exiting in finally releases the monitor even when Init or Advise throws.
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToDib handler, matching by delegate equality rather than by reference to
    /// the helper.
    /// </summary>
    public void remove_ScanToDib(_DFiScnEvents_ScanToDibEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        // A null list means nothing is registered or the provider was disposed, so removing any
        // handler then does nothing.
        if (m_aEventSinkHelpers == null)
          return;

        // The count is read before removal and is used both as the loop bound and to detect that
        // the last helper is being removed.
        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            // Helpers made for other events leave this field null and are skipped. Delegate Equals
            // compares target and method, so a new delegate for the same method on the same object
            // still matches.
            if (sinkHelper.m_ScanToDibDelegate != null && sinkHelper.m_ScanToDibDelegate.Equals(handler))
            {
              // The helper leaves the list before Unadvise runs; if Unadvise throws, the helper is
              // already gone and Dispose will not unregister it again.
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              // count is the size before RemoveAt, so count <= 1 means the list is now empty. For
              // example, with one handler count is 1 and the connection point is released; with
              // three handlers count is 3 and it stays.
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              // Only the first match is removed, so the index needs no adjustment after RemoveAt.
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one ScanToRaw handler the same way as the other add methods: one helper, one
    /// Advise, one cookie per handler.
    /// </summary>
    public void add_ScanToRaw(_DFiScnEvents_ScanToRawEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        // Init runs only under the monitor, so concurrent first adds still look up the connection
        // point once.
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        // The cookie is stored on the helper itself, so remove and Dispose can unregister it
        // without any other lookup.
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToRawDelegate = handler;
        // Helpers are appended in add order, and each remove scans from index 0, so the earliest
        // matching registration is removed first.
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToRaw handler.
    /// </summary>
    public void remove_ScanToRaw(_DFiScnEvents_ScanToRawEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        // Example: the list holds [A for ScanToDib, B for ScanToRaw, C for ScanToRaw] and B's
        // handler is removed. Index 0 is skipped because A's raw field is null, index 1 matches,
        // and B is removed and unadvised. Because count is 3, the connection point stays.
        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            // A handler that was never added finds no match, so the loop ends without any change.
            if (sinkHelper.m_ScanToRawDelegate != null && sinkHelper.m_ScanToRawDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              // Unadvise uses the cookie that Advise returned for this specific helper.
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                // Releasing here drops the runtime's reference to the COM connection point; the
                // next add gets a fresh one through Init.
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one DetectJobSeparator handler.
    /// </summary>
    public void add_DetectJobSeparator(_DFiScnEvents_DetectJobSeparatorEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        // After a remove has emptied the list and released the connection point, this check makes
        // the next add start over with Init rather than use a released object.
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        // An out parameter must be assigned, so the initial zero is only a placeholder until
        // Advise writes the real cookie.
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_DetectJobSeparatorDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one DetectJobSeparator handler.
    /// </summary>
    public void remove_DetectJobSeparator(_DFiScnEvents_DetectJobSeparatorEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        // A list that is present but empty can only occur if Init ran and the following Advise
        // threw; then count is 0 and the loop body never runs.
        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            // The null check comes first so that Equals is never called on an unset delegate
            // field.
            if (sinkHelper.m_DetectJobSeparatorDelegate != null && sinkHelper.m_DetectJobSeparatorDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                // Clearing the list together with the connection point keeps the rule that both
                // fields are null or both are set.
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one NegotiateCapabilities handler.
    /// </summary>
    public void add_NegotiateCapabilities(_DFiScnEvents_NegotiateCapabilitiesEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_NegotiateCapabilitiesDelegate = handler;
        // The add happens only after a successful Advise, so every helper in the list holds a
        // valid cookie.
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one NegotiateCapabilities handler.
    /// </summary>
    public void remove_NegotiateCapabilities(_DFiScnEvents_NegotiateCapabilitiesEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            // Each helper holds a handler for one event, so matching on this field alone cannot
            // remove a registration made for a different event.
            if (sinkHelper.m_NegotiateCapabilitiesDelegate != null && sinkHelper.m_NegotiateCapabilitiesDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one ScanToFile handler.
    /// </summary>
    public void add_ScanToFile(_DFiScnEvents_ScanToFileEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToFileDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToFile handler; if no helper matches, nothing is unadvised and nothing
    /// is released.
    /// </summary>
    public void remove_ScanToFile(_DFiScnEvents_ScanToFileEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_ScanToFileDelegate != null && sinkHelper.m_ScanToFileDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              // Example: handlers X and Y were added, so count is 2 when X is removed and the
              // connection point stays. When Y is then removed, count is 1, so the connection
              // point is released and both fields become null.
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one BeforeScan handler.
    /// </summary>
    public void add_BeforeScan(_DFiScnEvents_BeforeScanEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_BeforeScanDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one BeforeScan handler.
    /// </summary>
    public void remove_BeforeScan(_DFiScnEvents_BeforeScanEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            // Handlers added for other events never match here, even when the same method was also
            // subscribed to another event.
            if (sinkHelper.m_BeforeScanDelegate != null && sinkHelper.m_BeforeScanDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one DetectBarcode handler.
    /// </summary>
    public void add_DetectBarcode(_DFiScnEvents_DetectBarcodeEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_DetectBarcodeDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one DetectBarcode handler.
    /// </summary>
    public void remove_DetectBarcode(_DFiScnEvents_DetectBarcodeEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_DetectBarcodeDelegate != null && sinkHelper.m_DetectBarcodeDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one DetectPatchCode handler.
    /// </summary>
    public void add_DetectPatchCode(_DFiScnEvents_DetectPatchCodeEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_DetectPatchCodeDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one DetectPatchCode handler.
    /// </summary>
    public void remove_DetectPatchCode(_DFiScnEvents_DetectPatchCodeEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_DetectPatchCodeDelegate != null && sinkHelper.m_DetectPatchCodeDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one DetectBarcodeDetail handler.
    /// </summary>
    public void add_DetectBarcodeDetail(_DFiScnEvents_DetectBarcodeDetailEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_DetectBarcodeDetailDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one DetectBarcodeDetail handler.
    /// </summary>
    public void remove_DetectBarcodeDetail(_DFiScnEvents_DetectBarcodeDetailEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_DetectBarcodeDetailDelegate != null && sinkHelper.m_DetectBarcodeDetailDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one PropertySettingMultiImage handler.
    /// </summary>
    public void add_PropertySettingMultiImage(_DFiScnEvents_PropertySettingMultiImageEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_PropertySettingMultiImageDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one PropertySettingMultiImage handler.
    /// </summary>
    public void remove_PropertySettingMultiImage(_DFiScnEvents_PropertySettingMultiImageEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_PropertySettingMultiImageDelegate != null && sinkHelper.m_PropertySettingMultiImageDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one NegotiateCapabilitiesMultiImage handler.
    /// </summary>
    public void add_NegotiateCapabilitiesMultiImage(_DFiScnEvents_NegotiateCapabilitiesMultiImageEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_NegotiateCapabilitiesMultiImageDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one NegotiateCapabilitiesMultiImage handler.
    /// </summary>
    public void remove_NegotiateCapabilitiesMultiImage(_DFiScnEvents_NegotiateCapabilitiesMultiImageEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_NegotiateCapabilitiesMultiImageDelegate != null && sinkHelper.m_NegotiateCapabilitiesMultiImageDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one ScanToDib2 handler.
    /// </summary>
    public void add_ScanToDib2(_DFiScnEvents_ScanToDib2EventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToDib2Delegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToDib2 handler.
    /// </summary>
    public void remove_ScanToDib2(_DFiScnEvents_ScanToDib2EventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_ScanToDib2Delegate != null && sinkHelper.m_ScanToDib2Delegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one ScanToRaw2 handler.
    /// </summary>
    public void add_ScanToRaw2(_DFiScnEvents_ScanToRaw2EventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToRaw2Delegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToRaw2 handler.
    /// </summary>
    public void remove_ScanToRaw2(_DFiScnEvents_ScanToRaw2EventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_ScanToRaw2Delegate != null && sinkHelper.m_ScanToRaw2Delegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one PagePartition handler.
    /// </summary>
    public void add_PagePartition(_DFiScnEvents_PagePartitionEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_PagePartitionDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one PagePartition handler.
    /// </summary>
    public void remove_PagePartition(_DFiScnEvents_PagePartitionEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_PagePartitionDelegate != null && sinkHelper.m_PagePartitionDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one ScanToDibEx handler.
    /// </summary>
    public void add_ScanToDibEx(_DFiScnEvents_ScanToDibExEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToDibExDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToDibEx handler.
    /// </summary>
    public void remove_ScanToDibEx(_DFiScnEvents_ScanToDibExEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_ScanToDibExDelegate != null && sinkHelper.m_ScanToDibExDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Registers one ScanToRawEx handler.
    /// </summary>
    public void add_ScanToRawEx(_DFiScnEvents_ScanToRawExEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_ConnectionPoint == null)
          Init();

        _DFiScnEvents_SinkHelper sinkHelper = new _DFiScnEvents_SinkHelper();
        int cookie = 0;
        m_ConnectionPoint.Advise(sinkHelper, out cookie);
        sinkHelper.m_dwCookie = cookie;
        sinkHelper.m_ScanToRawExDelegate = handler;
        m_aEventSinkHelpers.Add(sinkHelper);
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Unregisters one ScanToRawEx handler.
    /// </summary>
    public void remove_ScanToRawEx(_DFiScnEvents_ScanToRawExEventHandler handler)
    {
      Monitor.Enter(this);
      try
      {
        if (m_aEventSinkHelpers == null)
          return;

        int count = m_aEventSinkHelpers.Count;
        int index = 0;
        if (0 < count)
        {
          do
          {
            _DFiScnEvents_SinkHelper sinkHelper = (_DFiScnEvents_SinkHelper)m_aEventSinkHelpers[index];
            if (sinkHelper.m_ScanToRawExDelegate != null && sinkHelper.m_ScanToRawExDelegate.Equals(handler))
            {
              m_aEventSinkHelpers.RemoveAt(index);
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
              if (count <= 1)
              {
                Marshal.ReleaseComObject(m_ConnectionPoint);
                m_ConnectionPoint = null;
                m_aEventSinkHelpers = null;
              }
              break;
            }
          } while (++index < count);
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
    }


    /// <summary>
    /// Keeps the event source as a connection point container without connecting yet; the
    /// connection point is looked up lazily on the first add.
    /// </summary>
    public _DFiScnEvents_EventProvider(Object container)
    {
      // The cast throws InvalidCastException when the object does not implement
      // IConnectionPointContainer, so a bad source fails here rather than at the first add.
      m_ConnectionPointContainer = (IConnectionPointContainer)container;
    }

    /// <summary>
    /// Unregisters every remaining helper and releases the connection point. The container
    /// reference is kept, so a later add would run Init again and reconnect.
    /// </summary>
    public void Dispose()
    {
      Monitor.Enter(this);
      try
      {
        // A null connection point means nothing is held, because no add has run or the last remove
        // already released it, so only SuppressFinalize remains to be done.
        if (m_ConnectionPoint != null)
        {
          if (m_aEventSinkHelpers != null)
          {
            // Each helper's cookie is unadvised before the connection point is released, since
            // Unadvise needs the live connection point.
            foreach (_DFiScnEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
              m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
          }
          Marshal.ReleaseComObject(m_ConnectionPoint);
          m_ConnectionPoint = null;
          // Clearing both fields lets any later remove return early on the null list.
          m_aEventSinkHelpers = null;
        }
      }
      finally
      {
        Monitor.Exit(this);
      }
      // This runs after the monitor is released and whether or not anything was held.
      GC.SuppressFinalize(this);
    }
  }
}
