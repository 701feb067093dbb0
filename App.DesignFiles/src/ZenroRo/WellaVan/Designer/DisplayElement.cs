using System;
using System.Collections;
using System.IO;
using App.DesignFiles;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;
using ZenroRo.WellaVan.Designer.FSharp;

namespace ZenroRo.WellaVan.Designer
{
  /// <summary>
  /// A picture file, or none.
  /// </summary>
  [Serializable]
  public sealed class Image : IEquatable<Image>, IStructuralEquatable
  {
    internal readonly FSharpOption<string> item;

    internal Image(FSharpOption<string> item)
    {
      this.item = item;
    }

    public static Image NewImage(FSharpOption<string> item)
    {
      return new Image(item);
    }

    /// <summary>
    /// "~" and the file, or only its name when stripPaths; "" for no picture.
    /// </summary>
    public string ToString(bool stripPaths)
    {
      return item == null ? "" : "~" + (stripPaths ? Path.GetFileName(item.Value) : item.Value);
    }

    public bool Equals(Image obj)
    {
      return obj != null && (item == null ? obj.item == null : obj.item != null && string.Equals(item.Value, obj.item.Value));
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as Image);
    }

    public bool Equals(object obj, IEqualityComparer comp)
    {
      return Equals(obj as Image);
    }

    public override int GetHashCode()
    {
      return item == null || item.Value == null ? 0 : item.Value.GetHashCode();
    }

    public int GetHashCode(IEqualityComparer comp)
    {
      return GetHashCode();
    }
  }

  /// <summary>
  /// Font name, size and style, written "Name,Size,Style" with the style as its number:
  /// "Arial,12,1" is bold Arial 12.
  /// </summary>
  [Serializable]
  public sealed class Font : IEquatable<Font>
  {
    internal readonly string name;
    internal readonly int size;
    internal readonly DesignFontStyle style;

    public Font(string name, int size, DesignFontStyle style)
    {
      this.name = name;
      this.size = size;
      this.style = style;
    }

    public override string ToString()
    {
      return name + "," + size.ToString() + "," + ((int)style).ToString();
    }

    public static FSharpOption<Font> TryParse(string text)
    {
      string[] parts = text.Split(',');
      if (parts.Length != 3) return null;
      FSharpOption<int> size = TryParser.Int32.Invoke(parts[1]);
      FSharpOption<int> style = TryParser.Int32.Invoke(parts[2]);
      if (size == null || style == null) return null;
      return FSharpOption<Font>.Some(new Font(parts[0], size.Value, (DesignFontStyle)style.Value));
    }

    public bool Equals(Font obj)
    {
      return obj != null && string.Equals(name, obj.name) && size == obj.size && style == obj.style;
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as Font);
    }

    public override int GetHashCode()
    {
      int hash = name == null ? 0 : name.GetHashCode();
      hash = -1640531527 + size + (hash << 6) + (hash >> 2);
      return -1640531527 + (int)style + (hash << 6) + (hash >> 2);
    }
  }

  /// <summary>
  /// The text colour, written "$AARRGGBB" as SerializeExtensions reads colours.
  /// </summary>
  [Serializable]
  public sealed class FontEffects : IEquatable<FontEffects>
  {
    internal readonly int color;

    public FontEffects(int color)
    {
      this.color = color;
    }

    public override string ToString()
    {
      return "$" + color.ToString("X8");
    }

    public static FSharpOption<FontEffects> TryParse(string text)
    {
      if (!text.StartsWith("$") || text.Length != 9) return null;
      try
      {
        return FSharpOption<FontEffects>.Some(new FontEffects(SerializeExtensions.hexint(text.Substring(1))));
      }
      catch (FormatException)
      {
        return null;
      }
    }

    public bool Equals(FontEffects obj)
    {
      return obj != null && color == obj.color;
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as FontEffects);
    }

    public override int GetHashCode()
    {
      return color;
    }
  }

  /// <summary>
  /// Text in a font, with an optional picture: the keys Font, Effects and Text0, Text1, ...; a
  /// picture stands first among the texts as "~file".
  /// </summary>
  [Serializable]
  public sealed class DisplayElement : IEquatable<DisplayElement>
  {
    internal readonly Font font;
    internal readonly FontEffects effects;
    internal readonly Image image;
    internal readonly FSharpList<string> lines;

    public DisplayElement(Font font, FontEffects effects, Image image, FSharpList<string> lines)
    {
      this.font = font;
      this.effects = effects;
      this.image = image;
      this.lines = lines;
    }

    public FSharpList<IniLine> ToIni(bool stripPaths)
    {
      FSharpList<string> text = image.item == null ? lines : FSharpList<string>.Cons(image.ToString(stripPaths), lines);
      return FSharpList<IniLine>.Cons(IniLine.NewData("Font", font.ToString()), FSharpList<IniLine>.Cons(IniLine.NewData("Effects", effects.ToString()), IniLine.ofList<string>("Text", ListModule.Map<string, string>(new DisplayElementParsing.QuoteText(), text))));
    }

    public FSharpList<string> Files
    {
      get { return image.item == null ? FSharpList<string>.Empty : FSharpList<string>.Cons(image.item.Value, FSharpList<string>.Empty); }
    }

    /// <summary>
    /// Pops Font, Effects and the texts; gives the element and the rest of the section, or None
    /// and the section unchanged.
    /// </summary>
    public static Tuple<FSharpOption<DisplayElement>, IniSection> TryParse(IniSection section)
    {
      Tuple<FSharpOption<string>, IniSection> popped = section.TryPopData("Font");
      FSharpOption<Tuple<DisplayElement, IniSection>> parsed = OptionModule.Bind<string, Tuple<DisplayElement, IniSection>>(new DisplayElementParsing.ParseFont(popped.Item2), popped.Item1);
      return parsed == null ? Tuple.Create((FSharpOption<DisplayElement>)null, section) : Tuple.Create(FSharpOption<DisplayElement>.Some(parsed.Value.Item1), parsed.Value.Item2);
    }

    public bool Equals(DisplayElement obj)
    {
      return obj != null && font.Equals(obj.font) && effects.Equals(obj.effects) && image.Equals(obj.image) && lines.Equals(obj.lines);
    }

    public override bool Equals(object obj)
    {
      return Equals(obj as DisplayElement);
    }

    public override int GetHashCode()
    {
      int hash = font.GetHashCode();
      hash = -1640531527 + effects.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + image.GetHashCode() + (hash << 6) + (hash >> 2);
      return -1640531527 + lines.GetHashCode() + (hash << 6) + (hash >> 2);
    }
  }
}
