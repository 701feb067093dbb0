/*
 * Holds a display design and its demo settings as immutable values and converts them to and from
 * INI-style sections. DemoProperties carries scan, floor and message timing values and turns them
 * into IniLine entries. Design bundles a background, a DemoProperties, flags, a size, floor names
 * and controls. Writing builds a MASTER section from the design's own lines plus the demo lines,
 * then one section per control; ToString joins these and Save writes them out. Reading turns text,
 * a stream or a zip archive into a list of IniSection, from which ParseLines takes the master
 * section and builds an optional Design.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;
using ICSharpCode.SharpZipLib.Zip;
using ZenroRo.WellaVan.Designer.FSharp;
using App.DesignFiles;

namespace ZenroRo.WellaVan.Designer
{
  /// <summary>
  /// Immutable set of demo settings with structural equality and ordering. MinScan is always
  /// checked first by the comparison and equality methods, and helper routines in DemoPropertyOps
  /// handle the remaining fields.
  /// </summary>
  [CompilationMapping(SourceConstructFlags.RecordType)]
  [Serializable()]
  public sealed class DemoProperties : IEquatable<DemoProperties>, System.Collections.IStructuralEquatable, System.IComparable<DemoProperties>, IComparable, System.Collections.IStructuralComparable
  {
    /// <summary>
    /// First key in ordering and equality, and the value that TryParse reads first.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal int minScan;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal int maxScan;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal int minFloorRun;
    /// <summary>
    /// Kept as a TimeSpan here, but ToIni writes it as a whole number of milliseconds.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal TimeSpan floorRunTime;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal TimeSpan floorStopTime;
    /// <summary>
    /// ToIni writes this one in whole seconds, not milliseconds.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal TimeSpan floorAccelerationTime;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal TimeSpan messageShowTime;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal TimeSpan timeBetweenMessages;
    /// <summary>
    /// Written unchanged as the ValidFloors data line.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal string floors;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal string messages;
    [CompilationMapping(SourceConstructFlags.Field, 0)]
    public int MinScan
    {
      get
      {
        return minScan;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 1)]
    public int MaxScan
    {
      get
      {
        return maxScan;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 2)]
    public int MinFloorRun
    {
      get
      {
        return minFloorRun;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 3)]
    public TimeSpan FloorRunTime
    {
      get
      {
        return floorRunTime;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 4)]
    public TimeSpan FloorStopTime
    {
      get
      {
        return floorStopTime;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 5)]
    public TimeSpan FloorAccelerationTime
    {
      get
      {
        return floorAccelerationTime;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 6)]
    public TimeSpan MessageShowTime
    {
      get
      {
        return messageShowTime;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 7)]
    public TimeSpan TimeBetweenMessages
    {
      get
      {
        return timeBetweenMessages;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 8)]
    public string Floors
    {
      get
      {
        return floors;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 9)]
    public string Messages
    {
      get
      {
        return messages;
      }
    }

    /// <summary>
    /// Stores every argument as given, with no range or null checks, so null strings are accepted.
    /// </summary>
    public DemoProperties(int minScan, int maxScan, int minFloorRun, TimeSpan floorRunTime, TimeSpan floorStopTime, TimeSpan floorAccelerationTime, TimeSpan messageShowTime, TimeSpan timeBetweenMessages, string floors, string messages)
    {
      this.minScan = minScan;
      this.maxScan = maxScan;
      this.minFloorRun = minFloorRun;
      this.floorRunTime = floorRunTime;
      this.floorStopTime = floorStopTime;
      this.floorAccelerationTime = floorAccelerationTime;
      this.messageShowTime = messageShowTime;
      this.timeBetweenMessages = timeBetweenMessages;
      this.floors = floors;
      this.messages = messages;
    }

    /// <summary>
    /// Compares MinScan first and only falls through to CompareWithNumbers on a tie. For example,
    /// MinScan 3 against 5 returns -1 without looking at any other field. A null argument sorts
    /// before this instance, so the result is 1.
    /// </summary>
    public int CompareTo(DemoProperties obj)
    {
      if (this != null)
      {
        if (obj != null)
        {
          int compareTo;
          compareTo = this.minScan < obj.minScan ? -1 : (this.minScan > obj.minScan ? 1 : 0);
          if (compareTo < 0)
          {
            return -1;
          }
          else if (compareTo > 0)
          {
            return 1;
          }

          return DemoPropertyOps.CompareWithNumbers(this, obj, null);
        }
        else
        {
          return 1;
        }
      }
      else
      {
        if (obj == null)
        {
          return 0;
        }

        return -1;
      }
    }
    
    /// <summary>
    /// The cast throws InvalidCastException for any non-DemoProperties argument. A null argument
    /// casts cleanly and goes to the typed overload, which returns 1.
    /// </summary>
    public int CompareTo(object obj)
    {
      return this.CompareTo((DemoProperties)obj);
    }
    
    /// <summary>
    /// Uses the same MinScan-first order as the typed CompareTo, but ties are settled with the
    /// caller's comparer rather than the default one.
    /// </summary>
    public int CompareTo(object obj, System.Collections.IComparer comp)
    {
      DemoProperties other = (DemoProperties)obj;
      if (this != null)
      {
        if (other != null)
        {
          int compareTo;
          compareTo = this.minScan < other.minScan ? -1 : (this.minScan > other.minScan ? 1 : 0);
          if (compareTo < 0)
          {
            return -1;
          }
          else if (compareTo > 0)
          {
            return 1;
          }

          return DemoPropertyOps.CompareNumbersWithComparer(comp, this, other, null);
        }
        else
        {
          return 1;
        }
      }
      else
      {
        if (other == null)
        {
          return 0;
        }

        return -1;
      }
    }

    /// <summary>
    /// Delegates the whole hash to GetHashWithComparer, so values that compare equal under the same
    /// comparer should hash alike.
    /// </summary>
    public int GetHashCode(System.Collections.IEqualityComparer comp)
    {
      if (this != null)
      {
        return DemoPropertyOps.GetHashWithComparer(comp, this, null);
      }

      return 0;
    }

    /// <summary>
    /// Routes through the structural overload with the generic equality comparer, so the plain and
    /// structural hashes always agree.
    /// </summary>
    public override sealed int GetHashCode()
    {
      return ((System.Collections.IStructuralEquatable)this).GetHashCode(LanguagePrimitives.GenericEqualityComparer);
    }

    /// <summary>
    /// Returns false for any object that is not a DemoProperties. A MinScan mismatch ends the check
    /// before the helper compares the other fields with comp.
    /// </summary>
    public bool Equals(object obj, System.Collections.IEqualityComparer comp)
    {
      if (this != null)
      {
        DemoProperties other = obj as DemoProperties;
        if (other != null)
        {
          if (this.minScan != other.minScan)
          {
            return false;
          }

          return DemoPropertyOps.EqualsWithComparer(this, other, comp, null);
        }
        else
        {
          return false;
        }
      }
      else
      {
        return obj == null;
      }
    }

    /// <summary>
    /// Emits exactly ten lines in a fixed order. The casts truncate toward zero: a FloorRunTime of
    /// 1.5 s gives 1500, while an acceleration time of 2.7 s gives 2. Values above int range do not
    /// fit in the cast.
    /// </summary>
    public FSharpList<IniLine> ToIni()
    {
      return FSharpList<IniLine>.Cons(IniLine.NewNumber("MinScanSlot", this.minScan), FSharpList<IniLine>.Cons(IniLine.NewNumber("MaxScanSlot", this.maxScan), FSharpList<IniLine>.Cons(IniLine.NewNumber("MinFloorRun", this.minFloorRun), FSharpList<IniLine>.Cons(IniLine.NewNumber("FloorRunTime", (int)this.floorRunTime.TotalMilliseconds), FSharpList<IniLine>.Cons(IniLine.NewNumber("FloorStopTime", (int)this.floorStopTime.TotalMilliseconds), FSharpList<IniLine>.Cons(IniLine.NewNumber("FloorAcDcTime", (int)this.floorAccelerationTime.TotalSeconds), FSharpList<IniLine>.Cons(IniLine.NewNumber("PriorityOnTime", (int)this.messageShowTime.TotalMilliseconds), FSharpList<IniLine>.Cons(IniLine.NewNumber("PriorityOffTime", (int)this.timeBetweenMessages.TotalMilliseconds), FSharpList<IniLine>.Cons(IniLine.NewData("ValidFloors", this.floors), FSharpList<IniLine>.Cons(IniLine.NewData("ValidMessages", this.messages), FSharpList<IniLine>.Empty))))))))));
    }

    /// <summary>
    /// Returns none when the section has no usable MinScanSlot number. Otherwise the number and the
    /// same section go to BindMaxScanSlot, whose option result becomes the return value.
    /// </summary>
    internal static FSharpOption<DemoProperties> TryParse(IniSection section)
    {
      return OptionModule.Bind<int, DemoProperties>(new DemoPropertyOps.BindMaxScanSlot(section), section.TryFindNumber("MinScanSlot"));
    }

    /// <summary>
    /// The whole comparison is left to EqualsDefault. A null argument gives false.
    /// </summary>
    public bool Equals(DemoProperties obj)
    {
      if (this != null)
      {
        if (obj != null)
        {
          return DemoPropertyOps.EqualsDefault(this, obj, null);
        }
        else
        {
          return false;
        }
      }
      else
      {
        return obj == null;
      }
    }

    /// <summary>
    /// Any argument that is not a DemoProperties, null included, gives false before the typed
    /// Equals runs.
    /// </summary>
    public override sealed bool Equals(object obj)
    {
      DemoProperties other = obj as DemoProperties;
      if (other != null)
      {
        return this.Equals(other);
      }
      else
      {
        return false;
      }
    }
  }

  /// <summary>
  /// Immutable design record with structural equality. It is the root value that is saved as and
  /// parsed from INI sections.
  /// </summary>
  [CompilationMapping(SourceConstructFlags.RecordType)]
  [Serializable()]
  public sealed class Design : IEquatable<Design>, System.Collections.IStructuralEquatable
  {
    /// <summary>
    /// Also supplies the first MASTER line, BackgroundFileName, and, when it holds a value, the
    /// first path returned by Files.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal Image background;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal DemoProperties demo;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal bool multiCar;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal bool useAscii;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal bool useZeroScan;
    /// <summary>
    /// Written as its underlying integer under LiveDataType.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal LiveDataKind liveData;
    /// <summary>
    /// Width and height are truncated to int when written; for example, 800.6 becomes 800.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal System.Windows.Size size;
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal FSharpList<string> floorNames;
    /// <summary>
    /// Order matters: each control's list index is passed to ControlToIniSection when it is
    /// written.
    /// </summary>
    [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
    internal FSharpList<Control> controls;
    [CompilationMapping(SourceConstructFlags.Field, 0)]
    public Image Background
    {
      get
      {
        return background;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 1)]
    public DemoProperties Demo
    {
      get
      {
        return demo;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 2)]
    public bool MultiCar
    {
      get
      {
        return multiCar;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 3)]
    public bool UseAscii
    {
      get
      {
        return useAscii;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 4)]
    public bool UseZeroScan
    {
      get
      {
        return useZeroScan;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 5)]
    public LiveDataKind LiveData
    {
      get
      {
        return liveData;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 6)]
    public System.Windows.Size Size
    {
      get
      {
        return size;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 7)]
    public FSharpList<string> FloorNames
    {
      get
      {
        return floorNames;
      }
    }

    [CompilationMapping(SourceConstructFlags.Field, 8)]
    public FSharpList<Control> Controls
    {
      get
      {
        return controls;
      }
    }

    /// <summary>
    /// Stores the values as given, without validation.
    /// </summary>
    public Design(Image background, DemoProperties demo, bool multiCar, bool useAscii, bool useZeroScan, LiveDataKind liveData, System.Windows.Size size, FSharpList<string> floorNames, FSharpList<Control> controls)
    {
      this.background = background;
      this.demo = demo;
      this.multiCar = multiCar;
      this.useAscii = useAscii;
      this.useZeroScan = useZeroScan;
      this.liveData = liveData;
      this.size = size;
      this.floorNames = floorNames;
      this.controls = controls;
    }
    
    /// <summary>
    /// The whole hash is computed by ComputeDesignHash with the caller's comparer.
    /// </summary>
    public int GetHashCode(System.Collections.IEqualityComparer comp)
    {
      if (this != null)
      {
        return DesignHelpers.ComputeDesignHash(comp, this, null);
      }

      return 0;
    }

    /// <summary>
    /// Uses the generic equality comparer so this hash matches the structural overload.
    /// </summary>
    public override sealed int GetHashCode()
    {
      return ((System.Collections.IStructuralEquatable)this).GetHashCode(LanguagePrimitives.GenericEqualityComparer);
    }

    /// <summary>
    /// Compares backgrounds first with comp, and only on a match hands the remaining fields to
    /// DesignsEqualWithComparer. Non-Design objects give false.
    /// </summary>
    public bool Equals(object obj, System.Collections.IEqualityComparer comp)
    {
      if (this != null)
      {
        Design other = obj as Design;
        if (other != null)
        {
          if (!this.background.Equals(other.background, comp))
          {
            return false;
          }

          return DesignHelpers.DesignsEqualWithComparer(this, other, comp, null);
        }
        else
        {
          return false;
        }
      }
      else
      {
        return obj == null;
      }
    }

    /// <summary>
    /// Line order is BackgroundFileName, the ten demo lines, MultiCar, UseAscii, LiveDataType,
    /// DesignWidth, DesignHeight, ZeroStart, then the FloorNames lines. Each floor name is passed
    /// through QuoteText before ofList turns the list into lines. stripPaths only affects how the
    /// background name is rendered.
    /// </summary>
    internal FSharpList<IniLine> BuildDesignSection(bool stripPaths)
    {
      return FSharpList<IniLine>.Cons(IniLine.NewData("BackgroundFileName", this.background.ToString(stripPaths)), Operators.op_Append<IniLine>(this.demo.ToIni(), Operators.op_Append<IniLine>(FSharpList<IniLine>.Cons(IniLine.NewFlag("MultiCar", this.multiCar), FSharpList<IniLine>.Cons(IniLine.NewFlag("UseAscii", this.useAscii), FSharpList<IniLine>.Cons(IniLine.NewNumber("LiveDataType", (int)this.liveData), FSharpList<IniLine>.Cons(IniLine.NewNumber("DesignWidth", (int)this.size.Width), FSharpList<IniLine>.Cons(IniLine.NewNumber("DesignHeight", (int)this.size.Height), FSharpList<IniLine>.Cons(IniLine.NewFlag("ZeroStart", this.useZeroScan), FSharpList<IniLine>.Empty)))))), IniLine.ofList<string>("FloorNames", ListModule.Map<string, string>(new DesignHelpers.QuoteText(), this.floorNames)))));
    }

    /// <summary>
    /// MASTER always comes first. Each control then becomes its own section, built from the
    /// control, its zero-based position and stripPaths.
    /// </summary>
    internal FSharpList<IniSection> ToIni(bool stripPaths)
    {
      return FSharpList<IniSection>.Cons(new IniSection("MASTER", this.BuildDesignSection(stripPaths)), ListModule.MapIndexed<Control, IniSection>(new DesignHelpers.ControlToIniSection(stripPaths), this.controls));
    }

    /// <summary>
    /// Gathers the file names referenced by the controls and puts the background's file first when
    /// one is set. Each name is then resolved against baseDirectory. With no background value and
    /// no control files, the result is an empty list.
    /// </summary>
    internal FSharpList<string> Files(string baseDirectory)
    {
      FSharpList<string> files;
      files = ListModule.Collect<Control, string>(new DesignHelpers.CollectFiles(), this.controls);
      return ListModule.Map<string, string>(new DesignHelpers.FullPathResolver(baseDirectory), this.background.item == null ? files : FSharpList<string>.Cons(this.background.item.Value, files));
    }

    /// <summary>
    /// Sections are separated by one blank line, and a single trailing newline follows the last
    /// section. Paths are kept because stripPaths is false.
    /// </summary>
    public override string ToString()
    {
      return string.Join<IniSection>(Environment.NewLine + Environment.NewLine, this.ToIni(false)) + Environment.NewLine;
    }

    /// <summary>
    /// A null stream throws ArgumentNullException before anything is written.
    /// </summary>
    public void Save(Stream stream)
    {
      if (LanguagePrimitives.HashCompare.GenericEqualityIntrinsic<Stream>(stream, null))
        throw new ArgumentNullException("stream");
      // The writer is flushed but not disposed, so the caller's stream stays open. Without the
      // Flush, buffered text could be lost. WriteLine adds one more newline after the text from
      // ToString.
      StreamWriter sw = new StreamWriter(stream);
      sw.WriteLine(this.ToString());
      sw.Flush();
    }

    [CompilationArgumentCounts(new int[] { 1, 1 })]
    internal static FSharpOption<Design> ParseLines(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data)
    {
      // List pick throws KeyNotFoundException when no section matches, so a missing master section
      // raises an error instead of returning none.
      IniSection master = ListModule.Pick<IniSection, IniSection>(new DesignHelpers.MasterSectionFilter(), data);
      // A master section without BackgroundFileName gives none. Otherwise MultiCarStage continues
      // with the parsers, all sections and the master section.
      return OptionModule.Bind<string, Design>(new DesignHelpers.MultiCarStage(subTypeParsers, data, master), master.TryFindData("BackgroundFileName"));
    }

    /// <summary>
    /// Parses INI text directly and does not involve an archive.
    /// </summary>
    public static FSharpOption<Design> Parse(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, string text)
    {
      // This is true only for a null string, which is rejected early.
      if (string.Equals(text, null))
        throw new ArgumentNullException("text");
      return ParseLines(subTypeParsers, SeqModule.ToList<IniSection>(IniSection.Parse(text)));
    }

    /// <summary>
    /// Reads plain INI sections from the stream rather than a zip archive.
    /// </summary>
    public static FSharpOption<Design> Parse(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, Stream stream)
    {
      if (LanguagePrimitives.HashCompare.GenericEqualityIntrinsic<Stream>(stream, null))
        throw new ArgumentNullException("stream");
      return ParseLines(subTypeParsers, SeqModule.ToList<IniSection>(IniSection.Load(stream)));
    }

    /// <summary>
    /// Each entry is paired with a lazily created MemoryStream, so an entry's content is only
    /// materialised when that Lazy is forced.
    /// </summary>
    internal static IEnumerable<Tuple<ZipEntry, Lazy<MemoryStream>>> ZipEntries(Stream stream)
    {
      return new DesignHelpers.ZipEntrySequence(stream);
    }

    public static FSharpOption<Design> Load(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, Stream stream)
    {
      if (LanguagePrimitives.HashCompare.GenericEqualityIntrinsic<Stream>(stream, null))
        throw new ArgumentNullException("stream");
      // Stops at the first entry for which CltEntryFilter yields a stream, so later matching
      // entries are ignored.
      FSharpOption<MemoryStream> designEntry = SeqModule.TryPick<Tuple<ZipEntry, Lazy<MemoryStream>>, MemoryStream>(new DesignHelpers.CltEntryFilter(), Design.ZipEntries(stream));
      // An archive with no such entry is treated as malformed, not as an empty design.
      if (designEntry == null)
        throw new FormatException("Design file not found in collection.");
      MemoryStream designStream = designEntry.Value;
      // Sections are turned into a list before parsing, so nothing reads from the archive stream
      // after this point.
      return ParseLines(subTypeParsers, SeqModule.ToList<IniSection>(IniSection.Load(designStream)));
    }

    public static FSharpOption<Design> Load(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, string fileName)
    {
      // The file is closed once Load returns. This is safe because the parse fully reads
      // everything it needs before returning.
      using (FileStream stream = File.OpenRead(fileName))
        return Load(subTypeParsers, stream);
    }

    /// <summary>
    /// Passes obj, even null, straight to DesignsEqual, which decides the result.
    /// </summary>
    public bool Equals(Design obj)
    {
      if (this != null)
      {
        return DesignHelpers.DesignsEqual(this, obj, null);
      }
      else
      {
        return obj == null;
      }
    }

    /// <summary>
    /// Non-Design arguments, null included, give false without calling the typed overload.
    /// </summary>
    public override sealed bool Equals(object obj)
    {
      Design other = obj as Design;
      if (other != null)
      {
        return this.Equals(other);
      }
      else
      {
        return false;
      }
    }
  }
}
