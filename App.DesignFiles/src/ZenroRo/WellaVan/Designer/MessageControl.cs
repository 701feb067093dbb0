/*
 * Models the TFMTDisplay message control. It holds two door-signal flags and three lists of
 * optional display elements: floor messages, priority messages and scheduled messages, each
 * scheduled one paired with its list of optional schedule periods. Parse builds an instance from
 * an INI section. ToIniSpecific writes the same data back as lines, and FilesSpecific gathers the
 * file names used by every present element. The static constructor resets the shared
 * ScheduleHelpers.Counter to zero when the type is first used.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using App.DesignFiles;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer {
  [Serializable]
  public class MessageControl : Control {
    internal FSharpList<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>> scheduledMessages;
    internal FSharpList<FSharpOption<DisplayElement>> priorityMessages;
    internal bool invertDoor;
    internal bool ignoreDoor;
    internal FSharpList<FSharpOption<DisplayElement>> floorMessages;
    internal static FSharpList<FSharpOption<SchedulePeriod>> oneEmptySchedule;
    internal static FSharpList<FSharpOption<SchedulePeriod>> twoEmptySchedule;
    internal static FSharpList<FSharpOption<SchedulePeriod>> threeEmptySchedule;
    internal static FSharpList<FSharpOption<SchedulePeriod>> neverScheduled;
    internal static int HashCounter;

    public MessageControl(
      string name,
      Rect bounds,
      int carNumber,
      bool visible,
      bool locked,
      DisplayElement baseElement,
      bool ignoreDoor,
      bool invertDoor,
      FSharpList<FSharpOption<DisplayElement>> floorMessages,
      FSharpList<FSharpOption<DisplayElement>> priorityMessages,
      FSharpList<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>> scheduledMessages)
      : base(name, bounds, carNumber, visible, locked, baseElement) {
      this.ignoreDoor = ignoreDoor;
      this.invertDoor = invertDoor;
      this.floorMessages = floorMessages;
      this.priorityMessages = priorityMessages;
      // The three message lists are stored as given. Absent entries are kept as None, so list
      // positions still match the numbered INI keys they came from.
      this.scheduledMessages = scheduledMessages;
    }

    public bool IgnoreDoor {
      get {
        return this.ignoreDoor;
      }
    }

    public bool InvertDoor {
      get {
        return this.invertDoor;
      }
    }

    public FSharpList<FSharpOption<DisplayElement>> FloorMessages {
      get {
        return this.floorMessages;
      }
    }

    public FSharpList<FSharpOption<DisplayElement>> PriorityMessages {
      get {
        return this.priorityMessages;
      }
    }

    public FSharpList<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>> ScheduledMessages {
      get {
        return this.scheduledMessages;
      }
    }

    public override string Type {
      get {
        return "TFMTDisplay";
      }
    }

    public override FSharpList<IniLine> ToIniSpecific(bool stripPaths) {
      // Curried collector: applying it to a key prefix and then to a list of optional elements
      // yields the INI lines for that prefix.
      FSharpFunc<string, FSharpFunc<FSharpList<FSharpOption<DisplayElement>>, FSharpList<IniLine>>> collectLines =
          new ScheduleHelpers.IniLinesCollector(stripPaths);
      IniLine ignoreDoorLine = IniLine.NewFlag("IgnoreDoorSignal", this.IgnoreDoor);
      IniLine invertDoorLine = IniLine.NewFlag("InvertDoorSignal", this.InvertDoor);
      FSharpList<IniLine> floorMessageLines = ScheduleHelpers.CollectIniLines(stripPaths, "FMessage", this.FloorMessages);
      FSharpList<IniLine> priorityMessageLines = ScheduleHelpers.CollectIniLines(stripPaths, "PMessage", this.PriorityMessages);
      FSharpFunc<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>, FSharpOption<DisplayElement>> projection =
          new ScheduleHelpers.DisplayElementProjection();
      // Strips the periods from each scheduled message so the TMessage lines come out in the same
      // shape as the floor and priority lines.
      FSharpList<FSharpOption<DisplayElement>> mapped =
          ListModule.Map<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>, FSharpOption<DisplayElement>>(new ScheduleHelpers.ScheduledElementBinder(projection), this.ScheduledMessages);
      FSharpList<IniLine> templateLines = collectLines.Invoke("TMessage").Invoke(mapped);
      // Takes each message's period list and concatenates them in message order into one flat
      // list. For example, messages with periods [p1; p2] and [p3] give [p1; p2; p3].
      FSharpList<FSharpOption<SchedulePeriod>> periods =
          ListModule.Collect<FSharpList<FSharpOption<SchedulePeriod>>, FSharpOption<SchedulePeriod>>(new ScheduleHelpers.IdentityPeriods(), ListModule.Map<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>, FSharpList<FSharpOption<SchedulePeriod>>>(new ScheduleHelpers.PeriodsSelector(), this.ScheduledMessages));
      // MapIndexed supplies each period's position in the flat list before Choose drops entries
      // its chooser returns None for and Filter drops those IsActivePeriod rejects. The surviving
      // lines are then built in the original order.
      FSharpList<IniLine> periodLines =
          ListModule.Map<Tuple<int, SchedulePeriod>, IniLine>(new ScheduleHelpers.PeriodToIniLine(), ListModule.Filter<Tuple<int, SchedulePeriod>>(new ScheduleHelpers.IsActivePeriod(), ListModule.Choose<Tuple<int, FSharpOption<SchedulePeriod>>, Tuple<int, SchedulePeriod>>(new ScheduleHelpers.OptionalIndexedPeriod(), ListModule.MapIndexed<FSharpOption<SchedulePeriod>, Tuple<int, FSharpOption<SchedulePeriod>>>(new ScheduleHelpers.IndexedPeriodFactory(), periods))));
      // Output order is IgnoreDoorSignal, InvertDoorSignal, FMessage lines, PMessage lines,
      // TMessage lines and then period lines.
      return FSharpList<IniLine>.Cons(ignoreDoorLine, FSharpList<IniLine>.Cons(invertDoorLine, Operators.op_Append<IniLine>(floorMessageLines, Operators.op_Append<IniLine>(priorityMessageLines, Operators.op_Append<IniLine>(templateLines, periodLines)))));
    }

    public override FSharpList<string> FilesSpecific {
      get {
        FSharpFunc<DisplayElement, FSharpList<string>> mapping = new ScheduleHelpers.DisplayElementFiles();
        FSharpFunc<FSharpOption<DisplayElement>, FSharpOption<DisplayElement>> filterCaller = new ScheduleHelpers.IdentityDisplayElement();
        FSharpList<FSharpOption<DisplayElement>> floor = this.FloorMessages;
        FSharpList<FSharpOption<DisplayElement>> priority = this.PriorityMessages;
        FSharpFunc<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>, FSharpOption<DisplayElement>> chooser = new ScheduleHelpers.DisplayElementOption();
        FSharpList<FSharpOption<DisplayElement>> scheduled =
            ListModule.Map<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>, FSharpOption<DisplayElement>>(new ScheduleHelpers.ScheduledElementOptionBinder(chooser), this.ScheduledMessages);
        // Concatenates floor, priority and scheduled entries in that order. Choose then keeps only
        // the elements its chooser returns Some for, so absent slots add no files.
        IEnumerable<DisplayElement> elements =
            SeqModule.Choose<FSharpOption<DisplayElement>, DisplayElement>(filterCaller, SeqModule.Concat<FSharpList<FSharpOption<DisplayElement>>, FSharpOption<DisplayElement>>(FSharpList<FSharpList<FSharpOption<DisplayElement>>>.Cons(floor, FSharpList<FSharpList<FSharpOption<DisplayElement>>>.Cons(priority, FSharpList<FSharpList<FSharpOption<DisplayElement>>>.Cons(scheduled, FSharpList<FSharpList<FSharpOption<DisplayElement>>>.Empty)))));
        // Each element's file list is produced and flattened in element order. ToList forces the
        // lazy sequence so the property returns a finished list.
        return SeqModule.ToList<string>(SeqModule.Concat<FSharpList<string>, string>(SeqModule.Map<DisplayElement, FSharpList<string>>(mapping, elements)));
      }
    }

    public override int GetHashCode() {
      int hash = base.GetHashCode();
      // Uses the same mixing step as the other controls. The three lists are hashed as whole
      // lists, so any change in element order or presence can change the hash.
      hash = -1640531527 + this.InvertDoor.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.IgnoreDoor.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.FloorMessages.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.PriorityMessages.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.ScheduledMessages.GetHashCode() + (hash << 6) + (hash >> 2);
      return hash;
    }

    public override bool Equals(object obj) {
      MessageControl messageControl = obj as MessageControl;
      if (messageControl != null) {
        MessageControl rhs = messageControl;
        // The base Control comparison runs first. After it come the two flags and then structural
        // comparison of the three lists, stopping at the first difference.
        return ((IEquatable<Control>) this).Equals(rhs)
            && this.IgnoreDoor == rhs.IgnoreDoor
            && this.InvertDoor == rhs.InvertDoor
            && this.FloorMessages.Equals(rhs.FloorMessages, LanguagePrimitives.GenericEqualityComparer)
            && this.PriorityMessages.Equals(rhs.PriorityMessages, LanguagePrimitives.GenericEqualityComparer)
            && this.ScheduledMessages.Equals(rhs.ScheduledMessages, LanguagePrimitives.GenericEqualityComparer);
      } else {
        return false;
      }
    }

    [ControlParser("TFMTDisplay")]
    public static FSharpOption<Control> Parse(ControlProperties properties, IniSection section) {
      Tuple<bool, IniSection> tuple1 = section.PopFlagOrDefault("IgnoreDoorSignal", false);
      IniSection rest1 = tuple1.Item2;
      bool ignoreDoor = tuple1.Item1;
      Tuple<bool, IniSection> tuple2 = rest1.PopFlagOrDefault("InvertDoorSignal", false);
      IniSection rest2 = tuple2.Item2;
      bool invertDoor = tuple2.Item1;
      // Each prefix is read from the same remaining lines with its own template parser, giving a
      // list of optional elements for that prefix.
      FSharpList<FSharpOption<DisplayElement>> floorMessages = IniLine.collapse<DisplayElement>("FMessage", new ScheduleHelpers.FMessageTemplateParser(), rest2.Lines);
      FSharpList<FSharpOption<DisplayElement>> priMessages = IniLine.collapse<DisplayElement>("PMessage", new ScheduleHelpers.PMessageTemplateParser(), rest2.Lines);
      FSharpList<FSharpOption<DisplayElement>> schedMessages = IniLine.collapse<DisplayElement>("TMessage", new ScheduleHelpers.TMessageTemplateParser(), rest2.Lines);
      // The TPeriods values pass through fillGaps before parsing, and each entry becomes an
      // optional SchedulePeriod through the optional period parser.
      FSharpList<FSharpOption<SchedulePeriod>> periods =
          ListModule
                .Map<FSharpOption<string>, FSharpOption<SchedulePeriod>>(
                  new ScheduleHelpers.OptionalPeriodParser(
                    new ScheduleHelpers.SchedulePeriodParser()),
                  FSharp.List2.fillGaps<string>(
                    rest2.Data("TPeriods")));
      // GroupElementsByPeriod starts from an empty accumulator and matches scheduled messages with
      // periods. Its result is reversed, then ElementPeriodsPairer turns each (optional element,
      // periods) pair into one optional scheduled entry.
      FSharpList<FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>> withPeriods =
          ListModule.Map<Tuple<FSharpOption<DisplayElement>, FSharpList<FSharpOption<SchedulePeriod>>>, FSharpOption<Tuple<DisplayElement, FSharpList<FSharpOption<SchedulePeriod>>>>>(new ScheduleHelpers.ElementPeriodsPairer(), ListModule.Reverse<Tuple<FSharpOption<DisplayElement>, FSharpList<FSharpOption<SchedulePeriod>>>>(ScheduleHelpers.GroupElementsByPeriod<FSharpOption<DisplayElement>>(FSharpList<Tuple<FSharpOption<DisplayElement>, FSharpList<FSharpOption<SchedulePeriod>>>>.Empty, schedMessages, periods)));
      // In the code shown, Parse returns Some whenever it finishes; it has no None branch.
      return FSharpOption<Control>.Some(new MessageControl(properties.Name, properties.Bounds, properties.CarNumber, properties.Visible, properties.Locked, properties.BaseElement, ignoreDoor, invertDoor, floorMessages, priMessages, withPeriods));
    }

    static MessageControl() {
      // A static constructor runs once, before the type is first used, so the shared counter
      // starts at zero before any MessageControl member touches it.
      ScheduleHelpers.Counter = 0;
    }
  }
}
