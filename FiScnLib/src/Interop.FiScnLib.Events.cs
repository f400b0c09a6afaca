/*
 * Declares the managed side of the scanner control's COM events: a parameterless delegate for each
 * event, the IDispatch source interface _DFiScnEvents, a sink class implementing it, and the
 * .NET-facing _DFiScnEvents_Event with its provider. A caller reads the ComEventInterface
 * attribute on _DFiScnEvents_Event to find the provider type, then constructs the provider with
 * the control object. After that, += and -= on the provider's events go through explicit accessors
 * to add_ and remove_ methods named after each event. A call to any interface method of a sink
 * runs only the delegate that sink holds for that event. InternalsVisibleTo lets the test assembly
 * construct the internal provider directly.
 */
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

[assembly: InternalsVisibleTo("Interop.FiScnLib.Tests")]

namespace FiScnLib
{
  /// <summary>スキャナーコントロールのイベント (引数なし)</summary>
  public delegate void _DFiScnEvents_ScanToDibEventHandler();
  /// <summary>
  /// Every member of _DFiScnEvents has a delegate here named after it plus EventHandler. The same
  /// name also appears on the sink field (m_&lt;name&gt;Delegate), the sink method, the .NET event
  /// and the add_/remove_ methods, so an event added to one place must be added to all of them.
  /// </summary>
  public delegate void _DFiScnEvents_ScanToRawEventHandler();
  public delegate void _DFiScnEvents_DetectJobSeparatorEventHandler();
  public delegate void _DFiScnEvents_NegotiateCapabilitiesEventHandler();
  public delegate void _DFiScnEvents_ScanToFileEventHandler();
  public delegate void _DFiScnEvents_BeforeScanEventHandler();
  public delegate void _DFiScnEvents_DetectBarcodeEventHandler();
  public delegate void _DFiScnEvents_DetectPatchCodeEventHandler();
  public delegate void _DFiScnEvents_DetectBarcodeDetailEventHandler();
  public delegate void _DFiScnEvents_PropertySettingMultiImageEventHandler();
  public delegate void _DFiScnEvents_NegotiateCapabilitiesMultiImageEventHandler();
  public delegate void _DFiScnEvents_ScanToDib2EventHandler();
  public delegate void _DFiScnEvents_ScanToRaw2EventHandler();
  public delegate void _DFiScnEvents_PagePartitionEventHandler();
  public delegate void _DFiScnEvents_ScanToDibExEventHandler();
  public delegate void _DFiScnEvents_ScanToRawExEventHandler();

  /// <summary>イベント (ソース) インターフェイス: コントロールの接続ポイントはこの GUID で探される</summary>
  [Guid("383DF552-B568-4E66-99C6-8ABBEE951537")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface _DFiScnEvents
  {
    /// <summary>
    /// All sixteen members take no arguments and return nothing, matching the delegates. The
    /// control reaches them through IDispatch, as the InterfaceType attribute declares.
    /// </summary>
    void ScanToDib();
    void ScanToRaw();
    void DetectJobSeparator();
    void NegotiateCapabilities();
    void ScanToFile();
    void BeforeScan();
    void DetectBarcode();
    void DetectPatchCode();
    void DetectBarcodeDetail();
    void PropertySettingMultiImage();
    void NegotiateCapabilitiesMultiImage();
    void ScanToDib2();
    void ScanToRaw2();
    void PagePartition();
    void ScanToDibEx();
    void ScanToRawEx();
  }

  /// <summary>購読ごとのシンク: 設定されたデリゲートだけを呼ぶ</summary>
  public sealed class _DFiScnEvents_SinkHelper : _DFiScnEvents
  {
    public int m_dwCookie;
    /// <summary>
    /// These public fields stay null unless code outside the sink assigns them. A sink can carry a
    /// handler for one event and leave the others empty.
    /// </summary>
    public _DFiScnEvents_ScanToDibEventHandler m_ScanToDibDelegate;
    public _DFiScnEvents_ScanToRawEventHandler m_ScanToRawDelegate;
    public _DFiScnEvents_DetectJobSeparatorEventHandler m_DetectJobSeparatorDelegate;
    public _DFiScnEvents_NegotiateCapabilitiesEventHandler m_NegotiateCapabilitiesDelegate;
    public _DFiScnEvents_ScanToFileEventHandler m_ScanToFileDelegate;
    public _DFiScnEvents_BeforeScanEventHandler m_BeforeScanDelegate;
    public _DFiScnEvents_DetectBarcodeEventHandler m_DetectBarcodeDelegate;
    public _DFiScnEvents_DetectPatchCodeEventHandler m_DetectPatchCodeDelegate;
    public _DFiScnEvents_DetectBarcodeDetailEventHandler m_DetectBarcodeDetailDelegate;
    public _DFiScnEvents_PropertySettingMultiImageEventHandler m_PropertySettingMultiImageDelegate;
    public _DFiScnEvents_NegotiateCapabilitiesMultiImageEventHandler m_NegotiateCapabilitiesMultiImageDelegate;
    public _DFiScnEvents_ScanToDib2EventHandler m_ScanToDib2Delegate;
    public _DFiScnEvents_ScanToRaw2EventHandler m_ScanToRaw2Delegate;
    public _DFiScnEvents_PagePartitionEventHandler m_PagePartitionDelegate;
    public _DFiScnEvents_ScanToDibExEventHandler m_ScanToDibExDelegate;
    public _DFiScnEvents_ScanToRawExEventHandler m_ScanToRawExDelegate;

    /// <summary>
    /// Each method tests its own field for null before calling it. An event reaching a sink that
    /// holds no handler for that event therefore does nothing and does not throw.
    /// </summary>
    public void ScanToDib() { if (m_ScanToDibDelegate != null) m_ScanToDibDelegate(); }
    public void ScanToRaw() { if (m_ScanToRawDelegate != null) m_ScanToRawDelegate(); }
    public void DetectJobSeparator() { if (m_DetectJobSeparatorDelegate != null) m_DetectJobSeparatorDelegate(); }
    public void NegotiateCapabilities() { if (m_NegotiateCapabilitiesDelegate != null) m_NegotiateCapabilitiesDelegate(); }
    public void ScanToFile() { if (m_ScanToFileDelegate != null) m_ScanToFileDelegate(); }
    public void BeforeScan() { if (m_BeforeScanDelegate != null) m_BeforeScanDelegate(); }
    public void DetectBarcode() { if (m_DetectBarcodeDelegate != null) m_DetectBarcodeDelegate(); }
    public void DetectPatchCode() { if (m_DetectPatchCodeDelegate != null) m_DetectPatchCodeDelegate(); }
    public void DetectBarcodeDetail() { if (m_DetectBarcodeDetailDelegate != null) m_DetectBarcodeDetailDelegate(); }
    public void PropertySettingMultiImage() { if (m_PropertySettingMultiImageDelegate != null) m_PropertySettingMultiImageDelegate(); }
    public void NegotiateCapabilitiesMultiImage() { if (m_NegotiateCapabilitiesMultiImageDelegate != null) m_NegotiateCapabilitiesMultiImageDelegate(); }
    public void ScanToDib2() { if (m_ScanToDib2Delegate != null) m_ScanToDib2Delegate(); }
    public void ScanToRaw2() { if (m_ScanToRaw2Delegate != null) m_ScanToRaw2Delegate(); }
    public void PagePartition() { if (m_PagePartitionDelegate != null) m_PagePartitionDelegate(); }
    public void ScanToDibEx() { if (m_ScanToDibExDelegate != null) m_ScanToDibExDelegate(); }
    public void ScanToRawEx() { if (m_ScanToRawExDelegate != null) m_ScanToRawExDelegate(); }
  }

  /// <summary>.NET 側のイベント: ランタイムはこの属性でプロバイダーを作る</summary>
  [ComEventInterface(typeof(_DFiScnEvents), typeof(_DFiScnEvents_EventProvider))]
  public interface _DFiScnEvents_Event
  {
    /// <summary>
    /// Program holds the provider as this interface and so do the tests, so += and -= here are what
    /// reach the provider. The ComEventInterface attribute pairs this interface with _DFiScnEvents
    /// as the source and with _DFiScnEvents_EventProvider as the type to create.
    /// </summary>
    event _DFiScnEvents_ScanToDibEventHandler ScanToDib;
    event _DFiScnEvents_ScanToRawEventHandler ScanToRaw;
    event _DFiScnEvents_DetectJobSeparatorEventHandler DetectJobSeparator;
    event _DFiScnEvents_NegotiateCapabilitiesEventHandler NegotiateCapabilities;
    event _DFiScnEvents_ScanToFileEventHandler ScanToFile;
    event _DFiScnEvents_BeforeScanEventHandler BeforeScan;
    event _DFiScnEvents_DetectBarcodeEventHandler DetectBarcode;
    event _DFiScnEvents_DetectPatchCodeEventHandler DetectPatchCode;
    event _DFiScnEvents_DetectBarcodeDetailEventHandler DetectBarcodeDetail;
    event _DFiScnEvents_PropertySettingMultiImageEventHandler PropertySettingMultiImage;
    event _DFiScnEvents_NegotiateCapabilitiesMultiImageEventHandler NegotiateCapabilitiesMultiImage;
    event _DFiScnEvents_ScanToDib2EventHandler ScanToDib2;
    event _DFiScnEvents_ScanToRaw2EventHandler ScanToRaw2;
    event _DFiScnEvents_PagePartitionEventHandler PagePartition;
    event _DFiScnEvents_ScanToDibExEventHandler ScanToDibEx;
    event _DFiScnEvents_ScanToRawExEventHandler ScanToRawEx;
  }

  /// <summary>プロバイダーのフィールドとイベント</summary>
  internal sealed partial class _DFiScnEvents_EventProvider : _DFiScnEvents_Event
  {
    /// <summary>
    /// State shared by all subscriptions on one provider: an IConnectionPointContainer (COM looks
    /// up a connection point on it by the source interface's GUID), an IConnectionPoint, and an
    /// untyped ArrayList named for the sink helpers.
    /// </summary>
    private IConnectionPointContainer m_ConnectionPointContainer;
    private ArrayList m_aEventSinkHelpers;
    private IConnectionPoint m_ConnectionPoint;

    /// <summary>
    /// These are explicit interface implementations, so the events exist only through a
    /// _DFiScnEvents_Event reference. Each accessor passes the handler unchanged to the add_ or
    /// remove_ method for the same event. The tests expect a handler added twice to be called
    /// twice, and removing a handler that was never added to change nothing.
    /// </summary>
    event _DFiScnEvents_ScanToDibEventHandler _DFiScnEvents_Event.ScanToDib { add { add_ScanToDib(value); } remove { remove_ScanToDib(value); } }
    event _DFiScnEvents_ScanToRawEventHandler _DFiScnEvents_Event.ScanToRaw { add { add_ScanToRaw(value); } remove { remove_ScanToRaw(value); } }
    event _DFiScnEvents_DetectJobSeparatorEventHandler _DFiScnEvents_Event.DetectJobSeparator { add { add_DetectJobSeparator(value); } remove { remove_DetectJobSeparator(value); } }
    event _DFiScnEvents_NegotiateCapabilitiesEventHandler _DFiScnEvents_Event.NegotiateCapabilities { add { add_NegotiateCapabilities(value); } remove { remove_NegotiateCapabilities(value); } }
    event _DFiScnEvents_ScanToFileEventHandler _DFiScnEvents_Event.ScanToFile { add { add_ScanToFile(value); } remove { remove_ScanToFile(value); } }
    event _DFiScnEvents_BeforeScanEventHandler _DFiScnEvents_Event.BeforeScan { add { add_BeforeScan(value); } remove { remove_BeforeScan(value); } }
    event _DFiScnEvents_DetectBarcodeEventHandler _DFiScnEvents_Event.DetectBarcode { add { add_DetectBarcode(value); } remove { remove_DetectBarcode(value); } }
    event _DFiScnEvents_DetectPatchCodeEventHandler _DFiScnEvents_Event.DetectPatchCode { add { add_DetectPatchCode(value); } remove { remove_DetectPatchCode(value); } }
    event _DFiScnEvents_DetectBarcodeDetailEventHandler _DFiScnEvents_Event.DetectBarcodeDetail { add { add_DetectBarcodeDetail(value); } remove { remove_DetectBarcodeDetail(value); } }
    event _DFiScnEvents_PropertySettingMultiImageEventHandler _DFiScnEvents_Event.PropertySettingMultiImage { add { add_PropertySettingMultiImage(value); } remove { remove_PropertySettingMultiImage(value); } }
    event _DFiScnEvents_NegotiateCapabilitiesMultiImageEventHandler _DFiScnEvents_Event.NegotiateCapabilitiesMultiImage { add { add_NegotiateCapabilitiesMultiImage(value); } remove { remove_NegotiateCapabilitiesMultiImage(value); } }
    event _DFiScnEvents_ScanToDib2EventHandler _DFiScnEvents_Event.ScanToDib2 { add { add_ScanToDib2(value); } remove { remove_ScanToDib2(value); } }
    event _DFiScnEvents_ScanToRaw2EventHandler _DFiScnEvents_Event.ScanToRaw2 { add { add_ScanToRaw2(value); } remove { remove_ScanToRaw2(value); } }
    event _DFiScnEvents_PagePartitionEventHandler _DFiScnEvents_Event.PagePartition { add { add_PagePartition(value); } remove { remove_PagePartition(value); } }
    event _DFiScnEvents_ScanToDibExEventHandler _DFiScnEvents_Event.ScanToDibEx { add { add_ScanToDibEx(value); } remove { remove_ScanToDibEx(value); } }
    event _DFiScnEvents_ScanToRawExEventHandler _DFiScnEvents_Event.ScanToRawEx { add { add_ScanToRawEx(value); } remove { remove_ScanToRawEx(value); } }
  }
}
