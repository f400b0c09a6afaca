/*
 * Tests the event provider against an AxFiScn control that reads pages from a feeder folder. Each
 * test subscribes lambdas that append letters to log, runs one scan, and compares the letters. The
 * constructor writes page a.txt and points FISCN_FEEDER at the folder, so a test that adds b.txt
 * scans two pages.
 */
using System;
using System.IO;
using AxFiScnLib;
using FiScnLib;
using Xunit;

/// <summary>イベントプロバイダーを代役コントロールで試す (最後のシンクの解除と Dispose は Mono では動かない)</summary>
public class EventProviderTests : IDisposable
{
  /// <summary>
  /// A new GUID per instance keeps folders apart, since xUnit creates a fresh instance for each
  /// test.
  /// </summary>
  private readonly string work = Path.Combine(Path.GetTempPath(), "FiScnLibTests-" + Guid.NewGuid().ToString("N"));
  private readonly AxFiScn scanner = new AxFiScn();
  private readonly _DFiScnEvents_Event events;
  private string log = "";

  public EventProviderTests()
  {
    events = new _DFiScnEvents_EventProvider(scanner);
    Directory.CreateDirectory(Path.Combine(work, "feeder"));
    File.WriteAllText(Path.Combine(work, "feeder", "a.txt"), "a");
    Environment.SetEnvironmentVariable("FISCN_FEEDER", Path.Combine(work, "feeder"));
  }

  public void Dispose()
  {
    scanner.Dispose();
    Directory.Delete(work, true);
  }

  private void AddPage(string name)
  {
    File.WriteAllText(Path.Combine(work, "feeder", name), name);
  }

  private void Scan()
  {
    scanner.FileName = Path.Combine(work, "out", "scan-#####");
    Assert.Equal(0, scanner.OpenScanner(0));
    Assert.Equal(0, scanner.StartScan(0));
    scanner.CloseScanner(0);
  }

  [Fact]
  public void SubscribedHandlerIsCalledForEachPage()
  {
    AddPage("b.txt");
    events.BeforeScan += () => log += "B";
    events.ScanToFile += () => log += "F";
    Scan();
    // BeforeScan fires once per scan and ScanToFile once per page, so pages a.txt and b.txt give
    // "BFF".
    Assert.Equal("BFF", log);
  }

  [Fact]
  public void TwoSubscriptionsEachGetTheEvent()
  {
    _DFiScnEvents_ScanToFileEventHandler h = () => log += "1";
    events.ScanToFile += h;
    events.ScanToFile += h;
    events.ScanToFile += () => log += "2";
    Scan();
    // The same delegate added twice counts as two subscriptions, giving "11" before "2".
    Assert.Equal("112", log);
  }

  [Fact]
  public void RemovingOneOfSeveralLeavesTheOthers()
  {
    _DFiScnEvents_ScanToFileEventHandler h1 = () => log += "1";
    _DFiScnEvents_ScanToFileEventHandler h2 = () => log += "2";
    events.ScanToFile += h1;
    events.ScanToFile += h1;
    events.ScanToFile += h2;
    events.BeforeScan += () => log += "B";
    events.ScanToFile -= h1;
    events.ScanToFile -= h2;
    Scan();
    // One -= h1 removes only one of the two h1 subscriptions, so the result is "B" then "1".
    Assert.Equal("B1", log);
  }

  [Fact]
  public void RemovingAHandlerNeverAddedChangesNothing()
  {
    // Each lambda is a new delegate instance, so none of these removals matches the handler that
    // was added.
    events.ScanToFile -= () => log += "x";
    events.ScanToFile += () => log += "1";
    events.ScanToFile -= () => log += "x";
    events.BeforeScan -= () => log += "x";
    Scan();
    Assert.Equal("1", log);
  }
}
