using System;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using AxFiScnLib;
using FiScnLib;

/// <summary>ランタイムの役: 属性からプロバイダーを作り、コントロールのイベントを購読・解除する</summary>
internal static class Program
{
  private static int Main()
  {
    // Feeder with two pages, and an output folder, in a temp folder of their own.
    string work = Path.Combine(Path.GetTempPath(), "FiScnLibExample");
    string feeder = Path.Combine(work, "feeder");
    Directory.CreateDirectory(feeder);
    File.WriteAllText(Path.Combine(feeder, "page1.txt"), "page 1");
    File.WriteAllText(Path.Combine(feeder, "page2.txt"), "page 2");
    Environment.SetEnvironmentVariable("FISCN_FEEDER", feeder);

    // What the runtime does for a COM control: the attribute names the provider for the events.
    var attr = (ComEventInterfaceAttribute)Attribute.GetCustomAttribute(typeof(_DFiScnEvents_Event), typeof(ComEventInterfaceAttribute));
    Console.WriteLine("source " + attr.SourceInterface.Name + " {" + attr.SourceInterface.GUID + "}, provider " + attr.EventProvider.Name);

    var scanner = new AxFiScn();
    var events = (_DFiScnEvents_Event)Activator.CreateInstance(attr.EventProvider,
      BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { scanner }, null);

    _DFiScnEvents_BeforeScanEventHandler before = () => Console.WriteLine("  BeforeScan");
    _DFiScnEvents_ScanToFileEventHandler toFile = () => Console.WriteLine("  ScanToFile");
    events.BeforeScan += before;
    events.ScanToFile += toFile;
    Scan(scanner, work, "scan1");

    // Not the last sink: removing it does not release the connection point (Mono refuses that).
    events.ScanToFile -= toFile;
    Console.WriteLine("ScanToFile handler removed");
    Scan(scanner, work, "scan2");
    return 0;
  }

  private static void Scan(AxFiScn scanner, string work, string name)
  {
    Console.WriteLine(name + ":");
    scanner.FileName = Path.Combine(work, "out", name + "-#####");
    int rc = scanner.OpenScanner(0);
    if (rc == 0)
      rc = scanner.StartScan(0);
    scanner.CloseScanner(0);
    Console.WriteLine("  result " + rc + ", files: " + string.Join(" ", Array.ConvertAll(Directory.GetFiles(Path.Combine(work, "out"), name + "-*"), Path.GetFileName)));
  }
}
