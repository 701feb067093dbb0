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
    internal readonly Tuple<TimeSpan, TimeSpan> gy;
    internal readonly ValidDirections gz;
    internal readonly int ha;
    internal readonly ScheduleDays hb;

    public SchedulePeriod(Tuple<TimeSpan, TimeSpan> times, ValidDirections directions, int duration, ScheduleDays days)
    {
      gy = times;
      gz = directions;
      ha = duration;
      hb = days;
    }

    /// <summary>
    /// Seconds the message shows.
    /// </summary>
    public int Duration
    {
      get { return ha; }
    }

    internal ValidDirections direction
    {
      get { return gz; }
    }

    internal ScheduleDays days
    {
      get { return hb; }
    }

    /// <summary>
    /// The message number is written only; reading takes a period's message from its place.
    /// </summary>
    public string ToString(int message)
    {
      return string.Join(",", message.ToString(), gy.Item1.ToString("hh\\:mm"), gy.Item2.ToString("hh\\:mm"), ((int)gz).ToString(), ha.ToString(), ((int)hb).ToString());
    }

    public static FSharpOption<SchedulePeriod> TryParse(string text)
    {
      string[] parts = text.Split(',');
      if (parts.Length != 6) return null;
      TimeSpan from, to;
      FSharpOption<int> directions = TryParser.jt.Invoke(parts[3]);
      FSharpOption<int> duration = TryParser.jt.Invoke(parts[4]);
      FSharpOption<int> days = TryParser.jt.Invoke(parts[5]);
      if (TryParser.jt.Invoke(parts[0]) == null || directions == null || duration == null || days == null
          || !TimeSpan.TryParseExact(parts[1], "hh\\:mm", CultureInfo.InvariantCulture, out from)
          || !TimeSpan.TryParseExact(parts[2], "hh\\:mm", CultureInfo.InvariantCulture, out to))
        return null;
      return FSharpOption<SchedulePeriod>.Some(new SchedulePeriod(Tuple.Create(from, to), (ValidDirections)directions.Value, duration.Value, (ScheduleDays)days.Value));
    }

    public bool Equals(SchedulePeriod obj)
    {
      return obj != null && gy.Equals(obj.gy) && gz == obj.gz && ha == obj.ha && hb == obj.hb;
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as SchedulePeriod);
    }

    public override int GetHashCode()
    {
      int hash = gy.GetHashCode();
      hash = -1640531527 + (int)gz + (hash << 6) + (hash >> 2);
      hash = -1640531527 + ha + (hash << 6) + (hash >> 2);
      return -1640531527 + (int)hb + (hash << 6) + (hash >> 2);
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
