using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.FSharp.Core;
using Xunit;
using ZenroRo.WellaVan.Designer;

namespace App.DesignFiles.Tests
{
  public class DesignTests
  {
    static readonly IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> Parsers =
      Control.NoParsers.Add("TFMTDisplay", MessageControl.Parse);

    const string Master = @"[MASTER]
BackgroundFileName=""~back.bmp""
MinScanSlot=1
MaxScanSlot=8
MinFloorRun=2
FloorRunTime=1500
FloorStopTime=3000
FloorAcDcTime=2
PriorityOnTime=5000
PriorityOffTime=10000
ValidFloors=1-10
ValidMessages=1-4
MultiCar=0
UseAscii=1
LiveDataType=1
DesignWidth=640
DesignHeight=480
ZeroStart=0
FloorNames0=""L""
FloorNames1=""1""
";

    const string Message = @"
[0]
type=TFMTDisplay
Location=10,20,300,40,1,V,U,Lift^A
Font=Arial,12,1
Effects=$FFFFFFFF
Text0=""Welcome""
IgnoreDoorSignal=1
TMessage0-Font=Arial,10,0
TMessage0-Effects=$FF00FF00
TMessage0-Text0=""~sale.bmp""
TMessage1-Font=Arial,10,0
TMessage1-Effects=$FF00FF00
TMessage1-Text0=""Closed""
TPeriods0=0,08:00,12:00,3,20,62
TPeriods1=0,12:00,17:00,1,30,62
TPeriods4=1,00:00,23:59,2,10,127
";

    const string Clock = @"
[1]
type=TClock
Location=0,0,100,20,1,H,L,Clock
Font=Arial,8,0
Effects=$FF000000
Format=hh:mm
";

    static string Collection(params Tuple<string, string>[] entries)
    {
      string file = Path.GetTempFileName();
      using (ZipOutputStream zip = new ZipOutputStream(File.Create(file)))
        foreach (Tuple<string, string> entry in entries)
        {
          zip.PutNextEntry(new ZipEntry(entry.Item1));
          byte[] data = Encoding.UTF8.GetBytes(entry.Item2);
          zip.Write(data, 0, data.Length);
        }
      return file;
    }

    [Fact]
    public void LoadsTheDesignEntryOfACollection()
    {
      string file = Collection(Tuple.Create("back.bmp", "BM"), Tuple.Create("design.clt", Master + Message + Clock));
      Design design = Design.Load(Parsers, file).Value;
      File.Delete(file);

      Assert.Equal(new[] { "L", "1" }, design.FloorNames);
      Assert.Equal(2, design.Demo.MinFloorRun);
      Assert.Equal(TimeSpan.FromSeconds(2), design.Demo.FloorAccelerationTime);
      MessageControl message = Assert.IsType<MessageControl>(design.Controls[0]);
      Assert.Equal("Lift,A", message.Name);
      Assert.Equal(new Rect(10, 20, 300, 40), message.Bounds);
      Assert.True(message.IgnoreDoor);
      Assert.Equal("TClock", Assert.IsType<UnknownControl>(design.Controls[1]).Type);
    }

    [Fact]
    public void CollectionWithoutDesignEntryIsRejected()
    {
      string file = Collection(Tuple.Create("design.txt", Master));
      Assert.Throws<FormatException>(() => Design.Load(Parsers, file));
      File.Delete(file);
    }

    [Fact]
    public void SavedLinesReadBackAsTheSameDesign()
    {
      Design design = Design.Parse(Parsers, Master + Message + Clock).Value;
      MemoryStream stream = new MemoryStream();
      design.Save(stream);
      string text = Encoding.UTF8.GetString(stream.ToArray());
      stream.Position = 0;

      Assert.Contains("Location=10,20,300,40,1,V,U,Lift^A", text);
      Assert.Contains("TPeriods4=1,00:00,23:59,2,10,127", text);
      Assert.Contains("Format=hh:mm", text);
      Assert.Equal(design, Design.Parse(Parsers, stream).Value);
    }

    [Fact]
    public void MasterWithoutAKeyGivesNoDesign()
    {
      Assert.True(OptionModule.IsNone(Design.Parse(Parsers, Master.Replace("ZeroStart=0", ""))));
    }

    [Fact]
    public void ScheduledMessagesTakeFourPeriodsEachInOrder()
    {
      MessageControl message = (MessageControl)Design.Parse(Parsers, Master + Message).Value.Controls.Head;
      var scheduled = message.ScheduledMessages.Select(m => m.Value.Item2.Select(p => p == null ? 0 : p.Value.Duration).ToArray()).ToArray();

      Assert.Equal(new[] { 20, 30, 0, 0 }, scheduled[0]);
      Assert.Equal(new[] { 10, 0, 0, 0 }, scheduled[1]);
      Assert.Equal(new[] { "sale.bmp" }, message.FilesSpecific);
    }

    [Fact]
    public void MorePeriodsThanMessagesIsAnError()
    {
      string text = Master + Message + "TPeriods8=2,08:00,09:00,3,5,1";
      Assert.Throws<IniException>(() => Design.Parse(Parsers, text));
    }
  }
}
