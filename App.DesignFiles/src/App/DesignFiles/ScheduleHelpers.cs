/*
 * Converts display elements to INI lines and pairs each element with a fixed four-slot list of
 * optional schedule periods, using F# lists, options and function objects. The static constructor
 * fills shared padding lists on MessageControl, which GroupElementsByPeriod then uses. The nested
 * FSharpFunc subclasses each wrap one small step, such as parsing, projecting, filtering or
 * indexing. Their Invoke methods can be handed to F# list and option functions as ordinary F#
 * functions. An absent F# option is the null reference, which is why several Invoke methods test
 * for null.
 */
namespace App.DesignFiles {
  using System;
  using Microsoft.FSharp.Collections;
  using Microsoft.FSharp.Core;
  using ZenroRo.WellaVan.Designer;
  using PeriodList = Microsoft.FSharp.Collections.FSharpList<Microsoft.FSharp.Core.FSharpOption<ZenroRo.WellaVan.Designer.SchedulePeriod>>;
  using ScheduledElement = System.Tuple<ZenroRo.WellaVan.Designer.DisplayElement, Microsoft.FSharp.Collections.FSharpList<Microsoft.FSharp.Core.FSharpOption<ZenroRo.WellaVan.Designer.SchedulePeriod>>>;

  internal static class ScheduleHelpers {
    internal static int Counter;

    /// <summary>
    /// The four padding lists are built by consing None onto the previous one, so they share tails:
    /// neverScheduled is None consed onto threeEmptySchedule, and so on down. Sharing is harmless
    /// because F# lists are immutable. The values are set when ScheduleHelpers is first used, so
    /// they are ready before GroupElementsByPeriod reads them.
    /// </summary>
    static ScheduleHelpers() {
      MessageControl.oneEmptySchedule = PeriodList.Cons(FSharpOption<SchedulePeriod>.None, PeriodList.Empty);
      MessageControl.twoEmptySchedule = PeriodList.Cons(FSharpOption<SchedulePeriod>.None, MessageControl.oneEmptySchedule);
      MessageControl.threeEmptySchedule = PeriodList.Cons(FSharpOption<SchedulePeriod>.None, MessageControl.twoEmptySchedule);
      MessageControl.neverScheduled = PeriodList.Cons(FSharpOption<SchedulePeriod>.None, MessageControl.threeEmptySchedule);
    }

    /// Collect the IniLines of all defined display elements under the given prefix.
    internal static FSharpList<IniLine> CollectIniLines(bool stripPaths, string prefix, FSharpList<FSharpOption<DisplayElement>> elements) {
      // Each element is turned into lines by DisplayElementIniConverter, so undefined (None)
      // elements add nothing to the result.
      return IniLine.collect<FSharpOption<DisplayElement>>(prefix, new DisplayElementIniConverter(stripPaths), elements);
    }

    /// Pair each element with up to four schedule periods, padding with empty periods;
    /// elements without periods are never scheduled. The result is built in reverse order.
    /// Raises an IniException if periods remain after all elements are used.
    internal static FSharpList<Tuple<T, PeriodList>> GroupElementsByPeriod<T>(FSharpList<Tuple<T, PeriodList>> build, FSharpList<T> elems, PeriodList periods) {
      // Each pass handles exactly one element. It takes up to four periods from the front of the
      // list and pads any shortfall from the shared lists, so every schedule has four slots.
      // Example with elements [a,b,c] and periods [p1..p6]: a gets [p1,p2,p3,p4], b gets
      // [p5,p6,None,None], c gets neverScheduled.
      while (true) {
        // When the periods are used up, each remaining element gets four empty slots until the
        // elements run out.
        if (periods.IsEmpty) {
          if (elems.IsEmpty) {
            return build;
          }
          build = FSharpList<Tuple<T, PeriodList>>.Cons(Tuple.Create(elems.Head, MessageControl.neverScheduled), build);
          elems = elems.Tail;
          continue;
        }

        // Periods are left over but no element remains, for example one element given five periods
        // fails on the second pass.
        if (elems.IsEmpty) {
          throw new IniException("Too many scheduled message periods.");
        }

        PeriodList second = periods.Tail;
        PeriodList schedule;
        PeriodList remaining = PeriodList.Empty;

        // A single period left, so three empty slots follow it.
        if (second.IsEmpty) {
          schedule = PeriodList.Cons(periods.Head, MessageControl.threeEmptySchedule);
        } else if (second.Tail.IsEmpty) {
          schedule = PeriodList.Cons(periods.Head, PeriodList.Cons(second.Head, MessageControl.twoEmptySchedule));
        } else if (second.Tail.Tail.IsEmpty) {
          schedule = PeriodList.Cons(periods.Head, PeriodList.Cons(second.Head, PeriodList.Cons(second.Tail.Head, MessageControl.oneEmptySchedule)));
        } else {
          // Despite its name, fourth is the list that starts at the fourth period. Only its head
          // goes into the schedule, and its tail carries over to the next element. With exactly
          // four periods that tail is empty.
          PeriodList fourth = second.Tail.Tail;
          schedule = PeriodList.Cons(periods.Head, PeriodList.Cons(second.Head, PeriodList.Cons(second.Tail.Head, PeriodList.Cons(fourth.Head, PeriodList.Empty))));
          remaining = fourth.Tail;
        }

        build = FSharpList<Tuple<T, PeriodList>>.Cons(Tuple.Create(elems.Head, schedule), build);
        elems = elems.Tail;
        // The remaining list is empty unless the four-period branch ran, so the shorter cases end
        // the period stream.
        periods = remaining;
      }
    }

    /// <summary>
    /// Converts one optional element to its INI lines, passing stripPaths through to ToIni.
    /// </summary>
    internal class DisplayElementIniConverter : FSharpFunc<FSharpOption<DisplayElement>, FSharpList<IniLine>> {
      public bool stripPaths;

      internal DisplayElementIniConverter(bool stripPaths) {
        this.stripPaths = stripPaths;
      }

      public override FSharpList<IniLine> Invoke(FSharpOption<DisplayElement> element) {
        if (element == null) {
          return FSharpList<IniLine>.Empty;
        }
        return element.Value.ToIni(stripPaths);
      }
    }

    /// <summary>
    /// A two-argument curried form of CollectIniLines that keeps stripPaths fixed, so only the
    /// prefix and the elements are supplied per call.
    /// </summary>
    internal class IniLinesCollector : OptimizedClosures.FSharpFunc<string, FSharpList<FSharpOption<DisplayElement>>, FSharpList<IniLine>> {
      public bool stripPaths;

      internal IniLinesCollector(bool stripPaths) {
        this.stripPaths = stripPaths;
      }

      public override FSharpList<IniLine> Invoke(string prefix, FSharpList<FSharpOption<DisplayElement>> elements) {
        return CollectIniLines(stripPaths, prefix, elements);
      }
    }

    /// <summary>
    /// Takes the element out of an element-and-periods pair and drops the periods. It is always
    /// Some.
    /// </summary>
    internal class DisplayElementProjection : FSharpFunc<ScheduledElement, FSharpOption<DisplayElement>> {
      internal DisplayElementProjection() {
      }

      public override FSharpOption<DisplayElement> Invoke(ScheduledElement x) {
        return FSharpOption<DisplayElement>.Some(x.Item1);
      }
    }

    /// <summary>
    /// Option.Bind gives None for an absent scheduled element; otherwise it returns whatever the
    /// binder returns.
    /// </summary>
    internal class ScheduledElementBinder : FSharpFunc<FSharpOption<ScheduledElement>, FSharpOption<DisplayElement>> {
      public FSharpFunc<ScheduledElement, FSharpOption<DisplayElement>> binder;

      internal ScheduledElementBinder(FSharpFunc<ScheduledElement, FSharpOption<DisplayElement>> binder) {
        this.binder = binder;
      }

      public override FSharpOption<DisplayElement> Invoke(FSharpOption<ScheduledElement> option) {
        return OptionModule.Bind<ScheduledElement, DisplayElement>(binder, option);
      }
    }

    /// <summary>
    /// Builds one data line from an index and a period, for example index 5 gives the key TPeriods5
    /// and calls ToString(1). The integer division means each block of four consecutive indices
    /// (0–3, 4–7, …) passes the same value to ToString.
    /// </summary>
    internal class PeriodToIniLine : FSharpFunc<Tuple<int, SchedulePeriod>, IniLine> {
      internal PeriodToIniLine() {
      }

      public override IniLine Invoke(Tuple<int, SchedulePeriod> indexedPeriod) {
        int index = indexedPeriod.Item1;
        SchedulePeriod period = indexedPeriod.Item2;
        return IniLine.NewData("TPeriods" + index.ToString(), period.ToString(index / 4));
      }
    }

    internal class IsActivePeriod : FSharpFunc<Tuple<int, SchedulePeriod>, bool> {
      internal IsActivePeriod() {
      }

      /// <summary>
      /// A period counts only when both its direction and its days are set. If either is None, it
      /// is filtered out.
      /// </summary>
      public override bool Invoke(Tuple<int, SchedulePeriod> indexedPeriod) {
        SchedulePeriod period = indexedPeriod.Item2;
        return period.direction != ValidDirections.None && period.days != ScheduleDays.None;
      }
    }

    internal class OptionalIndexedPeriod : FSharpFunc<Tuple<int, FSharpOption<SchedulePeriod>>, FSharpOption<Tuple<int, SchedulePeriod>>> {
      internal OptionalIndexedPeriod() {
      }

      /// <summary>
      /// Drops empty slots but keeps the original index, so the surviving periods still carry their
      /// slot positions.
      /// </summary>
      public override FSharpOption<Tuple<int, SchedulePeriod>> Invoke(Tuple<int, FSharpOption<SchedulePeriod>> indexedPeriod) {
        FSharpOption<SchedulePeriod> period = indexedPeriod.Item2;
        if (period == null) {
          return null;
        }
        return FSharpOption<Tuple<int, SchedulePeriod>>.Some(new Tuple<int, SchedulePeriod>(indexedPeriod.Item1, period.Value));
      }
    }

    /// <summary>
    /// Pairs an index with its optional period. It is a two-argument curried form, which suits
    /// indexed mapping over a period list.
    /// </summary>
    internal class IndexedPeriodFactory : OptimizedClosures.FSharpFunc<int, FSharpOption<SchedulePeriod>, Tuple<int, FSharpOption<SchedulePeriod>>> {
      internal IndexedPeriodFactory() {
      }

      public override Tuple<int, FSharpOption<SchedulePeriod>> Invoke(int i, FSharpOption<SchedulePeriod> p) {
        return new Tuple<int, FSharpOption<SchedulePeriod>>(i, p);
      }
    }

    /// <summary>
    /// Returns its argument unchanged, for F# functions that need a mapping step.
    /// </summary>
    internal class IdentityPeriods : FSharpFunc<PeriodList, PeriodList> {
      internal IdentityPeriods() {
      }

      public override PeriodList Invoke(PeriodList x) {
        return x;
      }
    }

    internal class PeriodsSelector : FSharpFunc<FSharpOption<ScheduledElement>, PeriodList> {
      internal PeriodsSelector() {
      }

      /// <summary>
      /// An absent element still yields four empty slots, which is the same shape as neverScheduled
      /// but built as a fresh list on each call.
      /// </summary>
      public override PeriodList Invoke(FSharpOption<ScheduledElement> scheduled) {
        if (scheduled == null) {
          return PeriodList.Cons(FSharpOption<SchedulePeriod>.None, PeriodList.Cons(FSharpOption<SchedulePeriod>.None, PeriodList.Cons(FSharpOption<SchedulePeriod>.None, PeriodList.Cons(FSharpOption<SchedulePeriod>.None, PeriodList.Empty))));
        }
        return scheduled.Value.Item2;
      }
    }

    internal class DisplayElementFiles : FSharpFunc<DisplayElement, FSharpList<string>> {
      internal DisplayElementFiles() {
      }

      /// <summary>
      /// Returns the file names the element reports through its Files property.
      /// </summary>
      public override FSharpList<string> Invoke(DisplayElement element) {
        return element.Files;
      }
    }

    internal class IdentityDisplayElement : FSharpFunc<FSharpOption<DisplayElement>, FSharpOption<DisplayElement>> {
      internal IdentityDisplayElement() {
      }

      public override FSharpOption<DisplayElement> Invoke(FSharpOption<DisplayElement> x) {
        return x;
      }
    }

    /// <summary>
    /// Same behaviour as DisplayElementProjection: wraps the pair's element in Some and ignores its
    /// periods.
    /// </summary>
    internal class DisplayElementOption : FSharpFunc<ScheduledElement, FSharpOption<DisplayElement>> {
      internal DisplayElementOption() {
      }

      public override FSharpOption<DisplayElement> Invoke(ScheduledElement x) {
        return FSharpOption<DisplayElement>.Some(x.Item1);
      }
    }

    /// <summary>
    /// Same behaviour as ScheduledElementBinder: absent input stays absent; otherwise the binder
    /// decides the result.
    /// </summary>
    internal class ScheduledElementOptionBinder : FSharpFunc<FSharpOption<ScheduledElement>, FSharpOption<DisplayElement>> {
      public FSharpFunc<ScheduledElement, FSharpOption<DisplayElement>> binder;

      internal ScheduledElementOptionBinder(FSharpFunc<ScheduledElement, FSharpOption<DisplayElement>> binder) {
        this.binder = binder;
      }

      public override FSharpOption<DisplayElement> Invoke(FSharpOption<ScheduledElement> option) {
        return OptionModule.Bind<ScheduledElement, DisplayElement>(binder, option);
      }
    }

    internal class FMessageTemplateParser : FSharpFunc<FSharpList<IniLine>, FSharpOption<DisplayElement>> {
      internal FMessageTemplateParser() {
      }

      /// <summary>
      /// The lines are wrapped in a section named FMessTemp before parsing. Only the first item of
      /// the TryParse result is kept, and the rest is discarded.
      /// </summary>
      public override FSharpOption<DisplayElement> Invoke(FSharpList<IniLine> lines) {
        return DisplayElement.TryParse(new IniSection("FMessTemp", lines)).Item1;
      }
    }

    internal class PMessageTemplateParser : FSharpFunc<FSharpList<IniLine>, FSharpOption<DisplayElement>> {
      internal PMessageTemplateParser() {
      }

      /// <summary>
      /// Same as the F parser but with the section name PMessTemp.
      /// </summary>
      public override FSharpOption<DisplayElement> Invoke(FSharpList<IniLine> lines) {
        return DisplayElement.TryParse(new IniSection("PMessTemp", lines)).Item1;
      }
    }

    internal class TMessageTemplateParser : FSharpFunc<FSharpList<IniLine>, FSharpOption<DisplayElement>> {
      internal TMessageTemplateParser() {
      }

      /// <summary>
      /// Same as the F parser but with the section name TMessTemp.
      /// </summary>
      public override FSharpOption<DisplayElement> Invoke(FSharpList<IniLine> lines) {
        return DisplayElement.TryParse(new IniSection("TMessTemp", lines)).Item1;
      }
    }

    internal class SchedulePeriodParser : FSharpFunc<string, FSharpOption<SchedulePeriod>> {
      internal SchedulePeriodParser() {
      }

      /// <summary>
      /// Parses one period from text. The result is None whenever TryParse returns None.
      /// </summary>
      public override FSharpOption<SchedulePeriod> Invoke(string text) {
        return SchedulePeriod.TryParse(text);
      }
    }

    internal class OptionalPeriodParser : FSharpFunc<FSharpOption<string>, FSharpOption<SchedulePeriod>> {
      public FSharpFunc<string, FSharpOption<SchedulePeriod>> binder;

      internal OptionalPeriodParser(FSharpFunc<string, FSharpOption<SchedulePeriod>> binder) {
        this.binder = binder;
      }

      /// <summary>
      /// A missing string gives no period; otherwise the binder's result is returned as is.
      /// </summary>
      public override FSharpOption<SchedulePeriod> Invoke(FSharpOption<string> option) {
        return OptionModule.Bind<string, SchedulePeriod>(binder, option);
      }
    }

    internal class ElementPeriodsPairer : FSharpFunc<Tuple<FSharpOption<DisplayElement>, PeriodList>, FSharpOption<ScheduledElement>> {
      internal ElementPeriodsPairer() {
      }

      /// <summary>
      /// Elements that are absent are dropped together with their periods. A present element is
      /// paired with its periods unchanged.
      /// </summary>
      public override FSharpOption<ScheduledElement> Invoke(Tuple<FSharpOption<DisplayElement>, PeriodList> pair) {
        FSharpOption<DisplayElement> element = pair.Item1;
        if (element == null) {
          return null;
        }
        return FSharpOption<ScheduledElement>.Some(new ScheduledElement(element.Value, pair.Item2));
      }
    }
  }
}
