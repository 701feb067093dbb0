/*
 * Supports saving and loading a Design: structural hashing and equality, small function objects
 * for writing controls as ini sections, collecting file lists and resolving paths, and a chain of
 * option-binding stages that builds a Design from a master ini section. The chain starts at
 * MultiCarStage.Invoke with the image path. Each stage looks up one master key, binds its result
 * into a new instance of the next stage, and passes along every value gathered so far.
 * DesignBuilder runs last, so any missing key yields None for the whole Design. The zip helpers
 * enumerate archive entries with lazily read contents and keep only the ".clt" entries.
 */
using ZenroRo.WellaVan.Designer;
using ICSharpCode.SharpZipLib.Zip;
using Microsoft.FSharp.Core;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Control;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows;

namespace App.DesignFiles
{
  internal static class DesignHelpers
  {
    /// <summary>
    /// Folds fields into one running value in a fixed order: controls, floorNames, size, liveData,
    /// useZeroScan, useAscii, multiCar, demo, background. Each step adds the constant, the field's
    /// hash and the previous value shifted left 6 and right 2, so reordering the lines changes
    /// every hash produced. Any two designs that the comparer treats as equal must hash alike, so a
    /// field added to the equality checks should be added here too.
    /// </summary>
    internal static int ComputeDesignHash(IEqualityComparer comp, ZenroRo.WellaVan.Designer.Design @this, Microsoft.FSharp.Core.Unit unitVar)
    {
      int hash = 0;
      // With hash still 0 both shifts give 0, so this step is just -1640531527 plus the controls
      // hash.
      hash = -1640531527 + (@this.controls.GetHashCode(comp) + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + (@this.floorNames.GetHashCode(comp) + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<Size>(comp, @this.size) + ((hash << 6) + (hash >> 2)));
      // The enum's integer value is mixed in directly; each bool below contributes 1 for true and
      // 0 for false.
      hash = -1640531527 + ((int)@this.liveData + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + ((@this.useZeroScan ? 1 : 0) + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + ((@this.useAscii ? 1 : 0) + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + ((@this.multiCar ? 1 : 0) + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + (@this.demo.GetHashCode(comp) + ((hash << 6) + (hash >> 2)));
      hash = -1640531527 + (@this.background.GetHashCode(comp) + ((hash << 6) + (hash >> 2)));
      return hash;
    }

    /// <summary>
    /// Unlike DesignsEqual, this comparer-based equality leaves background to its caller,
    /// Design.Equals(object, IEqualityComparer), which compares it first, as the hash includes it.
    /// </summary>
    internal static bool DesignsEqualWithComparer(ZenroRo.WellaVan.Designer.Design @this, ZenroRo.WellaVan.Designer.Design that, IEqualityComparer comp, Microsoft.FSharp.Core.Unit unitVar)
    {
      // The conditions are joined with &&, so evaluation stops at the first mismatch; the cheap
      // bool and enum checks run before the list comparisons at the end.
      DemoProperties demoProperties = @this.demo;
      DemoProperties equivTo = that.demo;
      return demoProperties.Equals(equivTo, comp) &&
        (@this.multiCar == that.multiCar) &&
        (@this.useAscii == that.useAscii) &&
        (@this.useZeroScan == that.useZeroScan) &&
        (@this.liveData == that.liveData) &&
        LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<Size>(comp, @this.size, that.size) &&
        @this.floorNames.Equals(that.floorNames, comp) &&
        @this.controls.Equals(that.controls, comp);
    }

    /// <summary>
    /// Returns false for a null obj before any field is read. The ER form of F# generic equality
    /// treats NaN as equal to itself, so two sizes whose double width or height is NaN still
    /// compare equal here.
    /// </summary>
    internal static bool DesignsEqual(ZenroRo.WellaVan.Designer.Design @this, ZenroRo.WellaVan.Designer.Design obj, Microsoft.FSharp.Core.Unit unitVar)
    {
      return (obj != null) &&
        @this.background.Equals(obj.background) &&
        @this.demo.Equals(obj.demo) &&
        (@this.multiCar == obj.multiCar) &&
        (@this.useAscii == obj.useAscii) &&
        (@this.useZeroScan == obj.useZeroScan) &&
        (@this.liveData == obj.liveData) &&
        LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<Size>(@this.size, obj.size) &&
        LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<FSharpList<string>>(@this.floorNames, obj.floorNames) &&
        LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<FSharpList<Control>>(@this.controls, obj.controls);
    }

    /// <summary>
    /// Wraps a file name in double quotes, so fn = a b.png gives "a b.png".
    /// </summary>
    [Serializable]
    internal class QuoteText : FSharpFunc<string, string>
    {
      internal QuoteText()
      {
      }
      public override string Invoke(string fn)
      {
        return string.Concat("\"" + fn, "\"");
      }
    }

    /// <summary>
    /// Turns the i-th control into an ini section named by its index, so index 3 becomes section
    /// "3". These digit-only names are the ones NumericSectionFilter keeps when a design is read
    /// back. stripPaths is passed unchanged to Control.ToIni for every control.
    /// </summary>
    [Serializable]
    internal class ControlToIniSection : OptimizedClosures.FSharpFunc<int, ZenroRo.WellaVan.Designer.Control, IniSection>
    {
      public bool stripPaths;

      internal ControlToIniSection(bool stripPaths)
      {
        this.stripPaths = stripPaths;
      }
      public override IniSection Invoke(int i, ZenroRo.WellaVan.Designer.Control c)
      {
        return new ZenroRo.WellaVan.Designer.IniSection(i.ToString(), c.ToIni(stripPaths));
      }
    }

    /// <summary>
    /// Lists a control's files as its base element's files followed by its specific ones; op_Append
    /// concatenates and keeps any duplicates.
    /// </summary>
    [Serializable]
    internal class CollectFiles : FSharpFunc<ZenroRo.WellaVan.Designer.Control, FSharpList<string>>
    {
      internal CollectFiles()
      {
      }
      public override FSharpList<string> Invoke(ZenroRo.WellaVan.Designer.Control c)
      {
        return Microsoft.FSharp.Core.Operators.op_Append<string>(c.baseElement.Files, c.FilesSpecific);
      }
    }

    [Serializable]
    internal class FullPathResolver : FSharpFunc<string, string>
    {
      public string baseDirectory;

      internal FullPathResolver(string baseDirectory)
      {
        this.baseDirectory = baseDirectory;
      }
      /// <summary>
      /// Path.Combine returns p unchanged when p is rooted, so absolute paths ignore baseDirectory.
      /// GetFullPath then collapses segments, so base C:\d with img\..\a.png gives C:\d\a.png.
      /// </summary>
      public override string Invoke(string p)
      {
        return Path.GetFullPath(Path.Combine(this.baseDirectory, p));
      }
    }

    [Serializable]
    internal class MasterSectionFilter : FSharpFunc<ZenroRo.WellaVan.Designer.IniSection, FSharpOption<ZenroRo.WellaVan.Designer.IniSection>>
    {
      internal MasterSectionFilter()
      {
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.IniSection> Invoke(ZenroRo.WellaVan.Designer.IniSection s)
      {
        // Matching ignores case, so "master" and "MASTER" both qualify. Any other section returns
        // null, which is F#'s None, so a choose-style caller drops it.
        return !string.Equals(s.Name, "Master", StringComparison.OrdinalIgnoreCase) ? null : FSharpOption<ZenroRo.WellaVan.Designer.IniSection>.Some(s);
      }
    }

    [Serializable]
    internal class UnquoteLineValue : FSharpFunc<FSharpOption<IniLine>, string>
    {
      internal UnquoteLineValue()
      {
      }
      public override string Invoke(FSharpOption<IniLine> l)
      {
        IniLine iniLine;
        // Only a present line whose union tag is 2, handled as the IniLine.Data case, yields text;
        // None or any other case gives an empty string rather than being skipped.
        if (l != null && (iniLine = l.Value).Tag == 2)
        {
          // Trim removes every leading and trailing quote character, so a value "Lobby" with
          // surrounding quotes becomes Lobby.
          return ((IniLine.Data)iniLine).item2.Trim('"');
        }
        return "";
      }
    }

    /// <summary>
    /// Returns its argument, for use with ListModule.Choose: Some controls are unwrapped and None
    /// results are dropped.
    /// </summary>
    [Serializable]
    internal class IdentityControlOption : FSharpFunc<FSharpOption<Control>, FSharpOption<Control>>
    {
      internal IdentityControlOption()
      {
      }
      public override FSharpOption<Control> Invoke(FSharpOption<Control> x)
      {
        return x;
      }
    }

    internal class ControlParser : FSharpFunc<IniSection, FSharpOption<Control>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;

      internal ControlParser(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers)
      {
        this.subTypeParsers = subTypeParsers;
      }
      /// <summary>
      /// Passes the sub-type parser table with each section to Control.TryParse; a None result
      /// means that section produced no control.
      /// </summary>
      public override FSharpOption<Control> Invoke(IniSection section)
      {
        return Control.TryParse(this.subTypeParsers, section);
      }
    }

    [Serializable]
    internal class NumericSectionFilter : FSharpFunc<IniSection, bool>
    {
      internal NumericSectionFilter()
      {
      }
      public override bool Invoke(IniSection s)
      {
        // Accepts names made only of digits: "12" passes, while "12a" and the empty string do not.
        return global::System.Text.RegularExpressions.Regex.IsMatch(s.Name, "^\\d+$");
      }
    }

    /// <summary>
    /// The final stage: by the time it runs, every master value has been found, so it always
    /// returns Some.
    /// </summary>
    internal class DesignBuilder : FSharpFunc<DemoProperties, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;
      public bool multiCar;
      public bool useAscii;
      public int liveDataType;
      public int designWidth;
      public int designHeight;
      public bool zeroStart;

      internal DesignBuilder(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath, bool multiCar, bool useAscii, int liveDataType, int designWidth, int designHeight, bool zeroStart)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
        this.multiCar = multiCar;
        this.useAscii = useAscii;
        this.liveDataType = liveDataType;
        this.designWidth = designWidth;
        this.designHeight = designHeight;
        this.zeroStart = zeroStart;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(DemoProperties demo)
      {
        // Each FloorNames line in the master source becomes one floor name, in source order. A
        // line that is not a data line still adds an empty name, so the list length follows the
        // number of lines found.
        FSharpList<string> floorNames = ListModule.Map<FSharpOption<IniLine>, string>(new UnquoteLineValue(), IniLine.toList("FloorNames", this.master.Source));
        // Only digit-named sections of data are parsed, in list order. Sections that fail to parse
        // are dropped without error, so the design may hold fewer controls than there are numeric
        // sections.
        FSharpList<Control> controls = ListModule.Choose<FSharpOption<Control>, Control>(new IdentityControlOption(), ListModule.Map<IniSection, FSharpOption<Control>>(new ControlParser(this.subTypeParsers), ListModule.Filter<IniSection>(new NumericSectionFilter(), this.data)));
        // Quotes are trimmed before the leading tildes, so a quoted ~bg.png becomes bg.png;
        // reversing the two calls would leave the tilde behind the opening quote.
        string background = this.imagePath.Trim('"').TrimStart('~');
        return FSharpOption<ZenroRo.WellaVan.Designer.Design>.Some(new ZenroRo.WellaVan.Designer.Design(
          Image.NewImage(FSharpOption<string>.Some(background)),
          demo,
          this.multiCar,
          this.useAscii,
          this.zeroStart,
          (LiveDataKind)this.liveDataType,
          new Size((double)this.designWidth, (double)this.designHeight),
          floorNames,
          controls));
      }
    }

    internal class DemoPropertiesStage : FSharpFunc<bool, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;
      public bool multiCar;
      public bool useAscii;
      public int liveDataType;
      public int designWidth;
      public int designHeight;

      internal DemoPropertiesStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath, bool multiCar, bool useAscii, int liveDataType, int designWidth, int designHeight)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
        this.multiCar = multiCar;
        this.useAscii = useAscii;
        this.liveDataType = liveDataType;
        this.designWidth = designWidth;
        this.designHeight = designHeight;
      }
      /// <summary>
      /// Parses the demo properties from the master section last of all; None there makes the whole
      /// result None, and Some reaches DesignBuilder along with zeroStart.
      /// </summary>
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(bool zeroStart)
      {
        return OptionModule.Bind<DemoProperties, ZenroRo.WellaVan.Designer.Design>(new DesignBuilder(this.subTypeParsers, this.data, this.master, this.imagePath, this.multiCar, this.useAscii, this.liveDataType, this.designWidth, this.designHeight, zeroStart), DemoProperties.TryParse(this.master));
      }
    }

    internal class ZeroStartStage : FSharpFunc<int, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;
      public bool multiCar;
      public bool useAscii;
      public int liveDataType;
      public int designWidth;

      internal ZeroStartStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath, bool multiCar, bool useAscii, int liveDataType, int designWidth)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
        this.multiCar = multiCar;
        this.useAscii = useAscii;
        this.liveDataType = liveDataType;
        this.designWidth = designWidth;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(int designHeight)
      {
        // Looks up the ZeroStart flag; its value becomes the zeroStart argument of
        // DemoPropertiesStage.Invoke.
        return OptionModule.Bind<bool, ZenroRo.WellaVan.Designer.Design>(new DemoPropertiesStage(this.subTypeParsers, this.data, this.master, this.imagePath, this.multiCar, this.useAscii, this.liveDataType, this.designWidth, designHeight), this.master.TryFindFlag("ZeroStart"));
      }
    }

    internal class DesignHeightStage : FSharpFunc<int, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;
      public bool multiCar;
      public bool useAscii;
      public int liveDataType;

      internal DesignHeightStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath, bool multiCar, bool useAscii, int liveDataType)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
        this.multiCar = multiCar;
        this.useAscii = useAscii;
        this.liveDataType = liveDataType;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(int designWidth)
      {
        // Looks up DesignHeight as a number; the width received here is stored in ZeroStartStage
        // and the height is passed to its Invoke.
        return OptionModule.Bind<int, ZenroRo.WellaVan.Designer.Design>(new ZeroStartStage(this.subTypeParsers, this.data, this.master, this.imagePath, this.multiCar, this.useAscii, this.liveDataType, designWidth), this.master.TryFindNumber("DesignHeight"));
      }
    }

    internal class DesignWidthStage : FSharpFunc<int, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;
      public bool multiCar;
      public bool useAscii;

      internal DesignWidthStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath, bool multiCar, bool useAscii)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
        this.multiCar = multiCar;
        this.useAscii = useAscii;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(int liveDataType)
      {
        // Looks up DesignWidth; the received liveDataType is carried forward and the width is
        // handed to DesignHeightStage.Invoke.
        return OptionModule.Bind<int, ZenroRo.WellaVan.Designer.Design>(new DesignHeightStage(this.subTypeParsers, this.data, this.master, this.imagePath, this.multiCar, this.useAscii, liveDataType), this.master.TryFindNumber("DesignWidth"));
      }
    }

    internal class LiveDataTypeStage : FSharpFunc<bool, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;
      public bool multiCar;

      internal LiveDataTypeStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath, bool multiCar)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
        this.multiCar = multiCar;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(bool useAscii)
      {
        // Looks up LiveDataType as a number; DesignBuilder later casts it to LiveDataKind without
        // a range check.
        return OptionModule.Bind<int, ZenroRo.WellaVan.Designer.Design>(new DesignWidthStage(this.subTypeParsers, this.data, this.master, this.imagePath, this.multiCar, useAscii), this.master.TryFindNumber("LiveDataType"));
      }
    }

    internal class UseAsciiStage : FSharpFunc<bool, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;
      public string imagePath;

      internal UseAsciiStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master, string imagePath)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
        this.imagePath = imagePath;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(bool multiCar)
      {
        // Looks up the UseAscii flag; the multiCar received here is stored in LiveDataTypeStage.
        return OptionModule.Bind<bool, ZenroRo.WellaVan.Designer.Design>(new LiveDataTypeStage(this.subTypeParsers, this.data, this.master, this.imagePath, multiCar), this.master.TryFindFlag("UseAscii"));
      }
    }

    /// <summary>
    /// Entry of the chain: it takes the image path and starts the lookups with MultiCar, then
    /// UseAscii, LiveDataType, DesignWidth, DesignHeight, ZeroStart and the demo properties. A
    /// missing or unparsable key stops the chain with None.
    /// </summary>
    internal class MultiCarStage : FSharpFunc<string, FSharpOption<ZenroRo.WellaVan.Designer.Design>>
    {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public FSharpList<IniSection> data;
      public IniSection master;

      internal MultiCarStage(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, FSharpList<IniSection> data, IniSection master)
      {
        this.subTypeParsers = subTypeParsers;
        this.data = data;
        this.master = master;
      }
      public override FSharpOption<ZenroRo.WellaVan.Designer.Design> Invoke(string imagePath)
      {
        return OptionModule.Bind<bool, ZenroRo.WellaVan.Designer.Design>(new UseAsciiStage(this.subTypeParsers, this.data, this.master, imagePath), this.master.TryFindFlag("MultiCar"));
      }
    }

    internal class ZipEntryStreamer : FSharpFunc<Microsoft.FSharp.Core.Unit, MemoryStream>
    {
      public ZipInputStream zipStream;

      internal ZipEntryStreamer(ZipInputStream zipStream)
      {
        this.zipStream = zipStream;
      }
      public override MemoryStream Invoke(Microsoft.FSharp.Core.Unit unitVar)
      {
        // Copies from the zip stream's current position to the end of the entry now being read,
        // then rewinds, so the caller reads the entry from its first byte.
        MemoryStream memoryStream = new MemoryStream();
        zipStream.CopyTo(memoryStream);
        memoryStream.Seek(0L, SeekOrigin.Begin);
        return memoryStream;
      }
    }

    /// <summary>
    /// Every enumerator wraps the same underlying stream in a new ZipInputStream, which starts
    /// reading at that stream's current position. Enumerating a second time therefore needs the
    /// stream moved back first.
    /// </summary>
    internal sealed class ZipEntrySequence : IEnumerable<Tuple<ZipEntry, Lazy<MemoryStream>>>
    {
      public Stream stream;

      public ZipEntrySequence(Stream stream)
      {
        this.stream = stream;
      }
      public IEnumerator<Tuple<ZipEntry, Lazy<MemoryStream>>> GetEnumerator()
      {
        using (ZipInputStream zipStream = new ZipInputStream(stream))
        {
          // With IsStreamOwner false, disposing the ZipInputStream when enumeration ends or is
          // abandoned leaves the caller's stream open.
          zipStream.IsStreamOwner = false;
          ZipEntry entry = zipStream.GetNextEntry();
          while (entry != null)
          {
            // All the lazies read from the one shared zipStream, so a value must be forced before
            // the enumerator moves on. After GetNextEntry runs, the stream holds the next entry's
            // data instead.
            yield return new Tuple<ZipEntry, Lazy<MemoryStream>>(entry, LazyExtensions.Create<MemoryStream>(new ZipEntryStreamer(zipStream)));
            entry = zipStream.GetNextEntry();
          }
        }
      }
      IEnumerator IEnumerable.GetEnumerator()
      {
        return GetEnumerator();
      }
    }

    [Serializable]
    internal class CltEntryFilter : FSharpFunc<Tuple<ZipEntry, Lazy<MemoryStream>>, FSharpOption<MemoryStream>>
    {
      internal CltEntryFilter()
      {
      }
      public override FSharpOption<MemoryStream> Invoke(Tuple<ZipEntry, Lazy<MemoryStream>> tupledArg)
      {
        ZipEntry item = tupledArg.Item1;
        Lazy<MemoryStream> item2 = tupledArg.Item2;
        string extension = Path.GetExtension(item.Name);
        // The ordinal match is case-sensitive, so ".CLT" entries are not kept. Other entries
        // return None without forcing their lazy, so their data is never copied.
        if (string.Equals(extension, ".clt", StringComparison.Ordinal))
        {
          // Forcing the value here, while this entry is current, reads its bytes into memory as
          // long as the sequence is consumed in order.
          return FSharpOption<MemoryStream>.Some(item2.Value);
        }
        return null;
      }
    }
  }
}
