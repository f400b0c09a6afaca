// スキャナの ActiveX コントロールとスキャナの代役 (stand-in).
// Stands in for the scanner's ActiveX control and the scanner behind it, which cannot run here
// (Mono's AxHost cannot create a handle). The paper feeder is the folder named by the environment
// variable FISCN_FEEDER: its files are the pages, scanned in name order.
using System;
using System.ComponentModel;
using System.IO;
using System.Windows.Forms;

namespace AxFiScnLib
{
  /// <summary>スキャナ コントロール (代役)</summary>
  public partial class AxFiScn : Control, ISupportInitialize
  {
    /// <summary>スキャナが見つからない (給紙フォルダがない)</summary>
    private const int ErrNoScanner = 0x00000101;
    /// <summary>給紙フォルダに用紙がない</summary>
    private const int ErrNoPaper = 0x00000201;
    /// <summary>ページを書き込めない</summary>
    private const int ErrWrite = 0x00000301;

    private string feeder;

    public AxHost.State OcxState { get; set; }
    public bool ShowSourceUI { get; set; }
    /// <summary>保存先: "dir\name-#####"; ##### はページ番号になる</summary>
    public string FileName { get; set; }
    public int ErrorCode { get; set; }

    // Filled in by the connection-point part of this class (AxFiScn.Events.cs), if present.
    partial void FireBeforeScan();
    partial void FireScanToFile();

    public int OpenScanner(int hwnd)
    {
      feeder = Environment.GetEnvironmentVariable("FISCN_FEEDER");
      if (!Directory.Exists(feeder))
        return Result(ErrNoScanner);
      return Result(0);
    }

    public int StartScan(int hwnd)
    {
      FireBeforeScan();
      string[] pages = Directory.GetFiles(feeder);
      if (pages.Length == 0)
        return Result(ErrNoPaper);
      Array.Sort(pages, StringComparer.Ordinal);
      // The caller gives a Windows path; '\' is a separator on every system here.
      string name = FileName.Replace('\\', Path.DirectorySeparatorChar);
      try
      {
        for (int i = 0; i < pages.Length; i++)
        {
          string file = name.Replace("#####", (i + 1).ToString("00000")) + Path.GetExtension(pages[i]);
          Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)));
          File.Copy(pages[i], file, true);
          FireScanToFile();
        }
      }
      catch (IOException)
      {
        return Result(ErrWrite);
      }
      catch (UnauthorizedAccessException)
      {
        return Result(ErrWrite);
      }
      return Result(0);
    }

    public int CloseScanner(int hwnd)
    {
      feeder = null;
      return Result(0);
    }

    public void BeginInit() { }
    public void EndInit() { }

    private int Result(int code)
    {
      ErrorCode = code;
      return code;
    }
  }
}
