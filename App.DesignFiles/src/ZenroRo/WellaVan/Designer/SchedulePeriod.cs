using System;
using System.Collections;
using System.Globalization;
using App.DesignFiles;
using Microsoft.FSharp.Core;
using ZenroRo.WellaVan.Designer.FSharp;

namespace ZenroRo.WellaVan.Designer
{
  /// <summary>
  /// When a scheduled message shows: from and to a time of day, in which travel directions, for
  /// how many seconds, on which days. Written "message,from,to,directions,seconds,days", such as
  /// "0,08:00,17:30,3,15,62" for message 0 both ways for 15 s on weekdays.
  /// </summary>
  [Serializable]
  public sealed class SchedulePeriod : IEquatable<SchedulePeriod>, IComparable<SchedulePeriod>, IStructuralComparable
  {
    internal readonly Tuple<TimeSpan, TimeSpan> times;
    internal readonly ValidDirections directions;
    internal readonly int duration;
    internal readonly ScheduleDays scheduleDays;

    public SchedulePeriod(Tuple<TimeSpan, TimeSpan> times, ValidDirections directions, int duration, ScheduleDays days)
    {
      this.times = times;
      this.directions = directions;
      this.duration = duration;
      scheduleDays = days;
    }

    /// <summary>
    /// Seconds the message shows.
    /// </summary>
    public int Duration
    {
      get { return duration; }
    }

    internal ValidDirections direction
    {
      get { return directions; }
    }

    internal ScheduleDays days
    {
      get { return scheduleDays; }
    }

    /// <summary>
    /// The message number is written only; reading takes a period's message from its place.
    /// </summary>
    public string ToString(int message)
    {
      return string.Join(",", message.ToString(), times.Item1.ToString("hh\\:mm"), times.Item2.ToString("hh\\:mm"), ((int)directions).ToString(), duration.ToString(), ((int)scheduleDays).ToString());
    }

    public static FSharpOption<SchedulePeriod> TryParse(string text)
    {
      string[] parts = text.Split(',');
      if (parts.Length != 6) return null;
      TimeSpan from, to;
      FSharpOption<int> directions = TryParser.Int32.Invoke(parts[3]);
      FSharpOption<int> duration = TryParser.Int32.Invoke(parts[4]);
      FSharpOption<int> days = TryParser.Int32.Invoke(parts[5]);
      if (TryParser.Int32.Invoke(parts[0]) == null || directions == null || duration == null || days == null
          || !TimeSpan.TryParseExact(parts[1], "hh\\:mm", CultureInfo.InvariantCulture, out from)
          || !TimeSpan.TryParseExact(parts[2], "hh\\:mm", CultureInfo.InvariantCulture, out to))
        return null;
      return FSharpOption<SchedulePeriod>.Some(new SchedulePeriod(Tuple.Create(from, to), (ValidDirections)directions.Value, duration.Value, (ScheduleDays)days.Value));
    }

    public bool Equals(SchedulePeriod obj)
    {
      return obj != null && times.Equals(obj.times) && directions == obj.directions && duration == obj.duration && scheduleDays == obj.scheduleDays;
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as SchedulePeriod);
    }

    public override int GetHashCode()
    {
      int hash = times.GetHashCode();
      hash = -1640531527 + (int)directions + (hash << 6) + (hash >> 2);
      hash = -1640531527 + duration + (hash << 6) + (hash >> 2);
      return -1640531527 + (int)scheduleDays + (hash << 6) + (hash >> 2);
    }

    public int CompareTo(SchedulePeriod obj)
    {
      return ScheduleComparer.Compare(this, obj, null);
    }

    public int CompareTo(object obj, IComparer comp)
    {
      return ScheduleComparer.CompareWithComparer(comp, this, (SchedulePeriod)obj, null);
    }
  }
}
