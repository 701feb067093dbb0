/*
 * Orders schedule periods field by field, adapts display elements to and from ini lines, and turns
 * a control into eight text values and back. ControlSerializeSequence writes left, top, width,
 * height, car number, a visible flag, a locked flag and the name with commas swapped for '^'.
 * LocationStringParser splits a comma-separated string into that same eight-field layout. Reading
 * runs LocationSectionParser, which pops the Location entry, then LocationStringParser, which
 * builds the bounds tuple, then ControlBuilder, which pops the type entry, then
 * SubTypeControlParser, which picks a parser by type name. Each stage passes on the section it
 * gets back from TryPopData, and a missing entry or bad field yields None, so the control is
 * dropped.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using ZenroRo.WellaVan.Designer;
using ZenroRo.WellaVan.Designer.FSharp;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;
using Microsoft.FSharp.Core.CompilerServices;
using Microsoft.FSharp.Linq;
namespace App.DesignFiles {
  internal static class ScheduleComparer {
    /// <summary>
    /// This is a lexicographic comparison: times decides first, then directions, duration and scheduleDays break ties in that
    /// order. directions and scheduleDays are compared by their int values.
    /// </summary>
    internal static int Compare(SchedulePeriod @this, SchedulePeriod obj, Unit unitVar) {
      int res = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic(LanguagePrimitives.GenericComparer, @this.times, obj.times);
      if (res < 0) return res;
      if (res > 0) return res;
      // Example: with equal times and directions casting to 1 and 2, this returns a negative value
      // and duration is never read.
      res = ((int)@this.directions).CompareTo((int)obj.directions);
      if (res < 0) return res;
      if (res > 0) return res;
      res = @this.duration.CompareTo(obj.duration);
      if (res < 0) return res;
      if (res > 0) return res;
      return ((int)@this.scheduleDays).CompareTo((int)obj.scheduleDays);
    }


    /// <summary>
    /// This uses the same field order as Compare, but times goes through the given comparer instead of
    /// the generic one.
    /// </summary>
    internal static int CompareWithComparer(IComparer comp, SchedulePeriod @this, SchedulePeriod obj, Unit unitVar) {
      int res = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic(comp, @this.times, obj.times);
      if (res < 0) return res;
      if (res > 0) return res;
      res = ((int)@this.directions).CompareTo((int)obj.directions);
      if (res < 0) return res;
      if (res > 0) return res;
      res = @this.duration.CompareTo(obj.duration);
      if (res < 0) return res;
      if (res > 0) return res;
      return ((int)@this.scheduleDays).CompareTo((int)obj.scheduleDays);
    }
  }


  internal static class ControlParsers {
    [Serializable]
    internal class IniLineConverter: FSharpFunc<FSharpOption<DisplayElement>, FSharpList<IniLine>> {
      /// <summary>
      /// Set once by the constructor and passed unchanged to ToIni on every call.
      /// </summary>
      public bool stripPaths;
      internal IniLineConverter(bool stripPaths) {
        this.stripPaths = stripPaths;
      }

      public override FSharpList<IniLine> Invoke(FSharpOption<DisplayElement> de) {
        // None arrives as null, so an absent element yields an empty list; a present one is turned
        // into lines by ToIni using the stored flag.
        return de == null ? FSharpList<IniLine>.Empty : de.Value.ToIni(stripPaths);
      }
    }


    [Serializable]
    internal class FilesSelector: FSharpFunc<DisplayElement, FSharpList<string>> {
      internal FilesSelector() { }
      public override FSharpList<string> Invoke(DisplayElement de) {
        return de.Files;
      }
    }


    [Serializable]
    internal class IdentityOption: FSharpFunc<FSharpOption<DisplayElement>, FSharpOption<DisplayElement>> {
      internal IdentityOption() { }
      public override FSharpOption<DisplayElement> Invoke(FSharpOption<DisplayElement> x) {
        return x;
      }
    }


    [Serializable]
    internal class FloorTempParser: FSharpFunc<FSharpList<IniLine>, FSharpOption<DisplayElement>> {
      internal FloorTempParser() { }
      public override FSharpOption<DisplayElement> Invoke(FSharpList<IniLine> lines) {
        // The section name is always FloorTemp whatever the lines hold, and only the first item of
        // the TryParse tuple is kept.
        return DisplayElement.TryParse(new IniSection("FloorTemp", lines)).Item1;
      }
    }
  }


  internal static partial class ControlFactory {
    [Serializable]
    internal class IntToStringConverter: FSharpFunc<int, string> {
      internal IntToStringConverter() { }
      public override string Invoke(int i) {
        // Turns each bounds number and the car number into text for ControlSerializeSequence.
        return i.ToString();
      }
    }


    internal sealed partial class ControlSerializeSequence: GeneratedSequenceBase<string> {
      public Control @this;
      public string Element;
      public IEnumerator<string> @enum;
      /// <summary>
      /// Drives GenerateNext: 0 builds the number enumerator, 2 resumes yielding numbers, 3 and 4
      /// yield the locked flag and the name, 5 ends the sequence and 6 means finished.
      /// </summary>
      public int State;
      public string current;

      /// <summary>
      /// Returns 1 with current holding the next value, or 0 when done. Example: bounds (10, 20,
      /// 100, 50), car 3, visible, unlocked, name "a,b" yields "10", "20", "100", "50", "3", "V",
      /// "U", "a^b".
      /// </summary>
      public override int GenerateNext(ref IEnumerable<string> next) {
        bool numbersDone = false;
        switch (State) {
          case 1:
            numbersDone = true;
            break;
          case 2:
            Element = null;
            break;
          case 3:
            State = 4;
            current = this.@this.locked ? "L" : "U";
            return 1;
          case 4:
            State = 5;
            current = this.@this.name.Replace(',', '^');
            return 1;
          case 5:
            State = 6;
            current = null;
            return 0;
          case 6:
            current = null;
            return 0;
          default:
            // The double bounds are cast to int, which truncates toward zero, so a left of 10.7 is
            // written as 10.
            IntToStringConverter toText = new IntToStringConverter();
            Rect bounds = this.@this.bounds;
            FSharpList<int> numbers = FSharpList<int>.Cons((int)bounds.Left, FSharpList<int>.Cons((int)bounds.Top, FSharpList<int>.Cons((int)bounds.Width, FSharpList<int>.Cons((int)bounds.Height, FSharpList<int>.Cons(this.@this.carNumber, FSharpList<int>.Empty)))));
            @enum = ((IEnumerable<string>)ListModule.Map<int, string>(toText, numbers)).GetEnumerator();
            State = 1;
            break;
        }
        // While numbers remain, each one is yielded and State stays 2, so the next call resumes
        // here. Once they run out, the enumerator is disposed and the visible flag is yielded.
        if (!numbersDone && @enum.MoveNext()) {
          Element = @enum.Current;
          State = 2;
          current = Element;
          return 1;
        }
        State = 6;
        if (@enum != null) @enum.Dispose();
        @enum = null;
        State = 3;
        current = this.@this.visible ? "V" : "H";
        return 1;
      }

      public override void Close() {
        Exception error = null;
        // State is set to 6 before Dispose runs, so the loop still ends if Dispose throws; the
        // caught exception is rethrown afterwards.
        while (State != 6) {
          try {
            if (State == 1 || State == 2) {
              State = 6;
              if (@enum != null) @enum.Dispose();
            }
            State = 6;
            current = null;
          } catch (Exception ex) {
            error = ex;
          }
        }
        if (error != null) {
          throw error;
        }
      }

      public override bool CheckClose {
        get {
          // Only states 1 and 2 hold an open number enumerator that Close must dispose.
          return State == 1 || State == 2;
        }
      }

      public override string LastGenerated {
        get {
          return current;
        }
      }

      public override IEnumerator<string> GetFreshEnumerator() {
        // The new instance gets the same control and a zero state, so each enumeration begins
        // again with the bounds numbers.
        return new ControlSerializeSequence(this.@this, null, null, 0, null);
      }
    }


    internal class SubTypeControlParser: FSharpFunc<string, FSharpOption<Control>> {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public DisplayElement displayElement;
      public Rect bounds;
      public int carNumber;
      public bool visible;
      public bool locked;
      public string name;
      public IniSection section;
      internal SubTypeControlParser(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, DisplayElement displayElement, Rect bounds, int carNumber, bool visible, bool locked, string name, IniSection section) {
        this.subTypeParsers = subTypeParsers;
        this.displayElement = displayElement;
        this.bounds = bounds;
        this.carNumber = carNumber;
        this.visible = visible;
        this.locked = locked;
        this.name = name;
        this.section = section;
      }

      public override FSharpOption<Control> Invoke(string typeName) {
        // A registered type name is handled by its parser, which may still return None. Any other
        // name becomes Some UnknownControl, which keeps the type name and section.source, so
        // unrecognised controls are kept rather than dropped.
        return subTypeParsers.ContainsKey(typeName) ? subTypeParsers[typeName].Invoke(new ControlProperties(name, bounds, carNumber, visible, locked, displayElement), section) : FSharpOption<Control>.Some(new UnknownControl(name, bounds, carNumber, visible, locked, displayElement, typeName, section.source));
      }
    }


    internal class ControlBuilder: FSharpFunc<Tuple<Rect, int, bool, bool, string>, FSharpOption<Control>> {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public DisplayElement displayElement;
      public IniSection section;
      internal ControlBuilder(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, DisplayElement displayElement, IniSection section) {
        this.subTypeParsers = subTypeParsers;
        this.displayElement = displayElement;
        this.section = section;
      }

      public override FSharpOption<Control> Invoke(Tuple<Rect, int, bool, bool, string> tupledArg) {
        Rect bounds = tupledArg.Item1;
        int carNumber = tupledArg.Item2;
        bool visible = tupledArg.Item3;
        bool locked = tupledArg.Item4;
        string name = tupledArg.Item5;
        // With no type entry, Bind returns None and the control is dropped. The subtype parser
        // gets the section returned by TryPopData, not the one this builder was given.
        Tuple<FSharpOption<string>, IniSection> popped = section.TryPopData("type");
        IniSection remaining = popped.Item2;
        return OptionModule.Bind<string, Control>(new SubTypeControlParser(subTypeParsers, displayElement, bounds, carNumber, visible, locked, name, remaining), popped.Item1);
      }
    }


    internal class LocationStringParser: FSharpFunc<string, FSharpOption<Control>> {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public DisplayElement displayElement;
      public IniSection section;
      internal LocationStringParser(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, DisplayElement displayElement, IniSection section) {
        this.subTypeParsers = subTypeParsers;
        this.displayElement = displayElement;
        this.section = section;
      }

      public override FSharpOption<Control> Invoke(string location) {
        // Example: "10,20,100,50,3,V,U,a^b" gives Rect(10, 20, 100, 50), car number 3, visible
        // true, locked false and name "a,b".
        string[] fields = location.Split(',');
        ControlBuilder builder = new ControlBuilder(subTypeParsers, displayElement, section);
        FSharpOption<Tuple<Rect, int, bool, bool, string>> tupleOption;
        // The string must have exactly eight comma-separated fields. Any other count, or a number
        // that fails TryParser.Int32, gives None, and the control is dropped rather than kept as
        // unknown.
        if (fields != null && fields.Length == 8) {
        string leftText = fields[0];
        string topText = fields[1];
        string widthText = fields[2];
        string heightText = fields[3];
        string carNumberText = fields[4];
        string visibleText = fields[5];
        string lockedText = fields[6];
        string escapedName = fields[7];
        FSharpOption<int> left = TryParser.Int32.Invoke(leftText);
        if (left != null) {
        FSharpOption<int> top = TryParser.Int32.Invoke(topText);
        if (top != null) {
        FSharpOption<int> width = TryParser.Int32.Invoke(widthText);
        if (width != null) {
        FSharpOption<int> height = TryParser.Int32.Invoke(heightText);
        if (height != null) {
        FSharpOption<int> carNumber = TryParser.Int32.Invoke(carNumberText);
        if (carNumber != null) {
          // The flags only test the leading text with StartsWith, so "Visible" counts as visible
          // and "v" does not. Every '^' in the name turns back into ','.
          tupleOption = FSharpOption<Tuple<Rect, int, bool, bool, string>>.Some(new Tuple<Rect, int, bool, bool, string>(new Rect((double)left.Value, (double)top.Value, (double)width.Value, (double)height.Value), carNumber.Value, visibleText.StartsWith("V"), lockedText.StartsWith("L"), escapedName.Replace('^', ',')));
        } else {
          tupleOption = null;
        }
        } else {
          tupleOption = null;
        }
        } else {
          tupleOption = null;
        }
        } else {
          tupleOption = null;
        }
        } else {
          tupleOption = null;
        }
        } else {
          tupleOption = null;
        }
        // Bind calls the builder only for Some, so a None tuple never reaches the type lookup.
        return OptionModule.Bind<Tuple<Rect, int, bool, bool, string>, Control>(builder, tupleOption);
      }
    }


    internal class LocationSectionParser: FSharpFunc<DisplayElement, FSharpOption<Control>> {
      public IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers;
      public IniSection section;
      internal LocationSectionParser(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, IniSection section) {
        this.subTypeParsers = subTypeParsers;
        this.section = section;
      }

      public override FSharpOption<Control> Invoke(DisplayElement displayElement) {
        // Location is popped before type, so later stages work on the section without it. With no
        // Location entry there is no control.
        Tuple<FSharpOption<string>, IniSection> popped = section.TryPopData("Location");
        IniSection remaining = popped.Item2;
        return OptionModule.Bind<string, Control>(new LocationStringParser(subTypeParsers, displayElement, remaining), popped.Item1);
      }
    }


    [Serializable]
    internal class IsPlainIniLine: FSharpFunc<IniLine, bool> {
      internal IsPlainIniLine() { }
      public override bool Invoke(IniLine l) {
        // Tags 3 and 4 give false and every other tag gives true.
        switch (l.Tag) {
          case 3:
          case 4:
            return false;
          default:
            return true;
        }
      }
    }
  }
}
