// スキャナの ActiveX コントロールの代役 (stand-in) の一部: イベントの接続ポイント。
// Part of the stand-in for the ActiveX scanner control: its connection-point container with one
// connection point for _DFiScnEvents, whose sinks get BeforeScan and ScanToFile.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using FiScnLib;

namespace AxFiScnLib
{
  public partial class AxFiScn : IConnectionPointContainer
  {
    /// <summary>COM の CONNECT_E_NOCONNECTION</summary>
    private const int CONNECT_E_NOCONNECTION = unchecked((int)0x80040200);

    private EventsConnectionPoint eventsPoint;

    private EventsConnectionPoint EventsPoint
    {
      get { return eventsPoint ?? (eventsPoint = new EventsConnectionPoint(this)); }
    }

    /// <summary>_DFiScnEvents 以外の GUID は COM と同じく失敗する</summary>
    public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
    {
      ppCP = null;
      if (riid != typeof(_DFiScnEvents).GUID)
        throw new COMException("no connection point", CONNECT_E_NOCONNECTION);
      ppCP = EventsPoint;
    }

    public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
    {
      throw new NotImplementedException();
    }

    partial void FireBeforeScan()
    {
      foreach (_DFiScnEvents sink in EventsPoint.Sinks())
        sink.BeforeScan();
    }

    partial void FireScanToFile()
    {
      foreach (_DFiScnEvents sink in EventsPoint.Sinks())
        sink.ScanToFile();
    }

    /// <summary>_DFiScnEvents の接続ポイント: Advise の順にクッキーを振る</summary>
    private sealed class EventsConnectionPoint : IConnectionPoint
    {
      private readonly IConnectionPointContainer container;
      private readonly SortedDictionary<int, _DFiScnEvents> sinks = new SortedDictionary<int, _DFiScnEvents>();
      private int lastCookie;

      public EventsConnectionPoint(IConnectionPointContainer container)
      {
        this.container = container;
      }

      // A copy, so that a handler may unsubscribe while the event is delivered.
      public List<_DFiScnEvents> Sinks()
      {
        return new List<_DFiScnEvents>(sinks.Values);
      }

      public void Advise(object pUnkSink, out int pdwCookie)
      {
        pdwCookie = ++lastCookie;
        sinks.Add(pdwCookie, (_DFiScnEvents)pUnkSink);
      }

      public void Unadvise(int dwCookie)
      {
        sinks.Remove(dwCookie);
      }

      public void GetConnectionInterface(out Guid pIID)
      {
        pIID = typeof(_DFiScnEvents).GUID;
      }

      public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
      {
        ppCPC = container;
      }

      public void EnumConnections(out IEnumConnections ppEnum)
      {
        throw new NotImplementedException();
      }
    }
  }
}
