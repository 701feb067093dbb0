using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using App.DesignFiles;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;
using ZenroRo.WellaVan.Designer.FSharp;

namespace ZenroRo.WellaVan.Designer
{
  /// <summary>
  /// One line of a section: key=number, key=flag, key=text, a ";" comment or a blank line. Flags
  /// are written as 1 or 0 and so read back as numbers.
  /// </summary>
  [Serializable]
  public abstract class IniLine : IEquatable<IniLine>, IComparable<IniLine>, IComparable
  {
    internal readonly int _tag;

    internal IniLine(int tag)
    {
      _tag = tag;
    }

    public int Tag
    {
      get { return _tag; }
    }

    [Serializable]
    public sealed class Number : IniLine
    {
      internal readonly string item1;
      internal readonly int item2;
      internal Number(string item1, int item2) : base(0) { this.item1 = item1; this.item2 = item2; }
    }

    [Serializable]
    public sealed class Flag : IniLine
    {
      internal readonly string item1;
      internal readonly bool item2;
      internal Flag(string item1, bool item2) : base(1) { this.item1 = item1; this.item2 = item2; }
    }

    [Serializable]
    public sealed class Data : IniLine
    {
      internal readonly string item1;
      internal readonly string item2;
      internal Data(string item1, string item2) : base(2) { this.item1 = item1; this.item2 = item2; }
    }

    [Serializable]
    public sealed class Comment : IniLine
    {
      internal readonly string item;
      internal Comment(string item) : base(3) { this.item = item; }
    }

    [Serializable]
    public sealed class Whitespace : IniLine
    {
      internal readonly string item;
      internal Whitespace(string item) : base(4) { this.item = item; }
    }

    public static IniLine NewNumber(string key, int value) { return new Number(key, value); }
    public static IniLine NewFlag(string key, bool value) { return new Flag(key, value); }
    public static IniLine NewData(string key, string value) { return new Data(key, value); }

    internal string Key
    {
      get
      {
        switch (Tag)
        {
          case 0: return ((Number)this).item1;
          case 1: return ((Flag)this).item1;
          case 2: return ((Data)this).item1;
          default: return null;
        }
      }
    }

    /// <summary>
    /// The text after "=": a number, 1 or 0 for a flag, or the data as it stands.
    /// </summary>
    internal string Value
    {
      get
      {
        switch (Tag)
        {
          case 0: return ((Number)this).item2.ToString(CultureInfo.InvariantCulture);
          case 1: return ((Flag)this).item2 ? "1" : "0";
          case 2: return ((Data)this).item2;
          default: return null;
        }
      }
    }

    public override string ToString()
    {
      switch (Tag)
      {
        case 3: return ";" + ((Comment)this).item;
        case 4: return ((Whitespace)this).item;
        default: return Key + "=" + Value;
      }
    }

    /// <summary>
    /// A value of digits alone is a Number, anything else Data; a line with no "=" is an error.
    /// </summary>
    internal static IniLine Parse(string text)
    {
      string t = text.Trim();
      if (t.Length == 0) return new Whitespace(text);
      if (t.StartsWith(";")) return new Comment(t.Substring(1));
      int eq = t.IndexOf('=');
      if (eq < 0) throw new IniException("Invalid line: " + text);
      string key = t.Substring(0, eq).Trim();
      string value = t.Substring(eq + 1).Trim();
      FSharpOption<int> number = Regex.IsMatch(value, "^-?\\d+$") ? TryParser.Int32.Invoke(value) : null;
      return number != null ? (IniLine)new Number(key, number.Value) : new Data(key, value);
    }

    /// <summary>
    /// Data lines key0, key1, ... with each item's text.
    /// </summary>
    public static FSharpList<IniLine> ofList<C>(string key, FSharpList<C> items)
    {
      return ListModule.MapIndexed<C, IniLine>(new IniLineHelpers.IndexedDataFactory<C>(key), items);
    }

    /// <summary>
    /// The lines key0, key1, ... in index order, None where a number is missing.
    /// </summary>
    public static FSharpList<FSharpOption<IniLine>> toList(string key, FSharpList<IniLine> lines)
    {
      FSharpList<Tuple<int, IniLine>> indexed = ListModule.Choose<IniLine, Tuple<int, IniLine>>(new IniLineHelpers.NumberKeyMatcher("^" + Regex.Escape(key) + "(\\d+)$"), lines);
      return List2.fillGaps<IniLine>(ListModule.SortBy<Tuple<int, IniLine>, int>(new IniLineHelpers.IndexedLineKeySelector(), indexed));
    }

    /// <summary>
    /// The lines of every item, each key prefixed with prefix, the item's index and "-".
    /// </summary>
    public static FSharpList<IniLine> collect<B>(string prefix, FSharpFunc<B, FSharpList<IniLine>> lines, FSharpList<B> items)
    {
      return ListModule.Concat<IniLine>(ListModule.MapIndexed<B, FSharpList<IniLine>>(new IniLineHelpers.PrefixedListMapper<B>(prefix, lines), items));
    }

    /// <summary>
    /// Reverses collect: groups the lines prefix0-…, prefix1-… by index, strips the prefix and
    /// parses each group; None where a number is missing or its group does not parse.
    /// </summary>
    public static FSharpList<FSharpOption<A>> collapse<A>(string prefix, FSharpFunc<FSharpList<IniLine>, FSharpOption<A>> parseItem, FSharpList<IniLine> lines)
    {
      FSharpList<Tuple<int, IniLine>> indexed = ListModule.Choose<IniLine, Tuple<int, IniLine>>(new IniLineHelpers.NumberKeyParser("^" + Regex.Escape(prefix) + "(\\d+)-(.+)$"), lines);
      FSharpMap<int, FSharpList<IniLine>> groups = ListModule.Fold<Tuple<int, IniLine>, FSharpMap<int, FSharpList<IniLine>>>(new IniLineHelpers.LineMapAppender(), MapModule.Empty<int, FSharpList<IniLine>>(), indexed);
      FSharpList<Tuple<int, FSharpList<IniLine>>> sorted = ListModule.SortBy<Tuple<int, FSharpList<IniLine>>, int>(new IniLineHelpers.IndexedLinesKeySelector(), MapModule.ToList<int, FSharpList<IniLine>>(groups));
      return ListModule.Map<FSharpOption<FSharpList<IniLine>>, FSharpOption<A>>(new IniLineHelpers.OptionBinder<A>(new IniLineHelpers.ReversedListParser<A>(parseItem)), List2.fillGaps<FSharpList<IniLine>>(sorted));
    }

    public bool Equals(IniLine obj)
    {
      return obj != null && _tag == obj._tag && IniLineHelpers.LinesEqual(this, obj, null);
    }

    public override bool Equals(object obj)
    {
      IniLine line = obj as IniLine;
      return line != null && IniLineHelpers.TagAndValueEquals(this, line, null);
    }

    public override int GetHashCode()
    {
      return IniLineHelpers.GetLineHashCode(this, null);
    }

    /// <summary>
    /// Lines of different cases order by case.
    /// </summary>
    public int CompareTo(IniLine obj)
    {
      return _tag != obj._tag ? _tag.CompareTo(obj._tag) : IniLineHelpers.CompareLines(this, obj, null);
    }

    public int CompareTo(object obj)
    {
      IniLine line = (IniLine)obj;
      return _tag != line._tag ? _tag.CompareTo(line._tag) : IniLineHelpers.CompareLinesOrdinal(this, line, null);
    }
  }

  /// <summary>
  /// A named section and its lines in file order. Reading a key leaves the section unchanged;
  /// popping one gives the value and a copy without that line.
  /// </summary>
  [Serializable]
  public sealed class IniSection
  {
    internal readonly string name;
    internal readonly FSharpList<IniLine> source;

    public IniSection(string name, FSharpList<IniLine> source)
    {
      this.name = name;
      this.source = source;
    }

    public string Name
    {
      get { return name; }
    }

    /// <summary>
    /// Every line, comments and blank lines too.
    /// </summary>
    public FSharpList<IniLine> Source
    {
      get { return source; }
    }

    /// <summary>
    /// The lines without comments and blank lines.
    /// </summary>
    public FSharpList<IniLine> Lines
    {
      get { return ListModule.Filter<IniLine>(new ControlFactory.IsPlainIniLine(), source); }
    }

    private IniLine Find(string key, Func<IniLine, bool> fits)
    {
      return source.FirstOrDefault(l => string.Equals(l.Key, key) && fits(l));
    }

    private IniSection Without(Func<IniLine, bool> drop)
    {
      return new IniSection(name, ListModule.Filter<IniLine>(FSharpFunc<IniLine, bool>.FromConverter(l => !drop(l)), source));
    }

    private static bool IsFlag(IniLine l) { return l.Tag == 1 || l.Tag == 0; }
    private static bool IsData(IniLine l) { return l.Tag == 2 || l.Tag == 0; }

    /// <summary>
    /// A flag line, or a number line read as non-zero.
    /// </summary>
    private static bool FlagOf(IniLine l)
    {
      return l.Tag == 1 ? ((IniLine.Flag)l).item2 : ((IniLine.Number)l).item2 != 0;
    }

    public FSharpOption<int> TryFindNumber(string key)
    {
      IniLine line = Find(key, l => l.Tag == 0);
      return line == null ? null : FSharpOption<int>.Some(((IniLine.Number)line).item2);
    }

    public FSharpOption<bool> TryFindFlag(string key)
    {
      IniLine line = Find(key, IsFlag);
      return line == null ? null : FSharpOption<bool>.Some(FlagOf(line));
    }

    public FSharpOption<string> TryFindData(string key)
    {
      IniLine line = Find(key, IsData);
      return line == null ? null : FSharpOption<string>.Some(line.Value);
    }

    public Tuple<bool, IniSection> PopFlagOrDefault(string key, bool defaultValue)
    {
      IniLine line = Find(key, IsFlag);
      return line == null ? Tuple.Create(defaultValue, this) : Tuple.Create(FlagOf(line), Without(l => ReferenceEquals(l, line)));
    }

    public Tuple<FSharpOption<string>, IniSection> TryPopData(string key)
    {
      IniLine line = Find(key, IsData);
      return line == null ? Tuple.Create((FSharpOption<string>)null, this) : Tuple.Create(FSharpOption<string>.Some(line.Value), Without(l => ReferenceEquals(l, line)));
    }

    /// <summary>
    /// The values of the lines key0, key1, ... with their numbers, in file order.
    /// </summary>
    public FSharpList<Tuple<int, string>> Data(string key)
    {
      FSharpList<Tuple<int, IniLine>> indexed = ListModule.Choose<IniLine, Tuple<int, IniLine>>(IndexedKey(key), source);
      return ListModule.Map<Tuple<int, IniLine>, Tuple<int, string>>(FSharpFunc<Tuple<int, IniLine>, Tuple<int, string>>.FromConverter(t => Tuple.Create(t.Item1, t.Item2.Value)), indexed);
    }

    public Tuple<FSharpList<Tuple<int, string>>, IniSection> PopData(string key)
    {
      IniLineHelpers.NumberKeyMatcher matcher = IndexedKey(key);
      return Tuple.Create(Data(key), Without(l => matcher.Invoke(l) != null));
    }

    private static IniLineHelpers.NumberKeyMatcher IndexedKey(string key)
    {
      return new IniLineHelpers.NumberKeyMatcher("^" + Regex.Escape(key) + "(\\d+)$");
    }

    public override string ToString()
    {
      return "[" + name + "]" + string.Concat(source.Select(l => Environment.NewLine + l.ToString()));
    }

    /// <summary>
    /// Splits the text into sections at each "[Name]" line. Blank lines closing a section are
    /// left out; only comments and blank lines may stand before the first section.
    /// </summary>
    public static IEnumerable<IniSection> Parse(string text)
    {
      FSharpFunc<Tuple<string, FSharpList<IniLine>>, IniSection> final = FSharpFunc<Tuple<string, FSharpList<IniLine>>, IniSection>.FromConverter(s =>
        new IniSection(s.Item1, ListModule.Reverse<IniLine>(ListModule.SkipWhile<IniLine>(FSharpFunc<IniLine, bool>.FromConverter(l => l.Tag == 4), s.Item2))));
      FSharpFunc<FSharpOption<Tuple<string, FSharpList<IniLine>>>, FSharpFunc<string, Tuple<FSharpOption<Tuple<string, FSharpList<IniLine>>>, FSharpOption<IniSection>>>> f =
        FuncConvert.FromFunc<FSharpOption<Tuple<string, FSharpList<IniLine>>>, string, Tuple<FSharpOption<Tuple<string, FSharpList<IniLine>>>, FSharpOption<IniSection>>>((state, raw) =>
        {
          string t = raw.Trim();
          if (t.StartsWith("[") && t.EndsWith("]"))
          {
            return Tuple.Create(FSharpOption<Tuple<string, FSharpList<IniLine>>>.Some(Tuple.Create(t.Substring(1, t.Length - 2), FSharpList<IniLine>.Empty)), state == null ? null : FSharpOption<IniSection>.Some(final.Invoke(state.Value)));
          }
          IniLine line = IniLine.Parse(raw);
          if (state == null)
          {
            if (line.Tag < 3) throw new IniException("Line outside a section: " + raw);
            return Tuple.Create((FSharpOption<Tuple<string, FSharpList<IniLine>>>)null, (FSharpOption<IniSection>)null);
          }
          return Tuple.Create(FSharpOption<Tuple<string, FSharpList<IniLine>>>.Some(Tuple.Create(state.Value.Item1, FSharpList<IniLine>.Cons(line, state.Value.Item2))), (FSharpOption<IniSection>)null);
        });
      return Seq2.collapse(final, f, text.Split(new[] { "\r\n", "\n" }, StringSplitOptions.None));
    }

    /// <summary>
    /// Reads the stream to its end and parses it; the stream is left open.
    /// </summary>
    public static IEnumerable<IniSection> Load(Stream stream)
    {
      return Parse(new StreamReader(stream).ReadToEnd());
    }
  }

  [Serializable]
  public class IniException : Exception
  {
    public IniException(string message) : base(message)
    {
    }
  }
}
