using System;
using System.Collections.Generic;
using System.Windows;
using App.DesignFiles;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer
{
  /// <summary>
  /// A design element in a numbered section: its type, its "Location" and a base element, then
  /// what its type adds.
  /// </summary>
  [Serializable]
  public abstract class Control : IEquatable<Control>
  {
    internal readonly string name;
    internal readonly Rect bounds;
    internal readonly int carNumber;
    internal readonly bool visible;
    internal readonly bool locked;
    internal readonly DisplayElement baseElement;

    protected Control(string name, Rect bounds, int carNumber, bool visible, bool locked, DisplayElement baseElement)
    {
      this.name = name;
      this.bounds = bounds;
      this.carNumber = carNumber;
      this.visible = visible;
      this.locked = locked;
      this.baseElement = baseElement;
    }

    /// <summary>
    /// A parser table without types, so every control loads as an UnknownControl; Add gives a
    /// table with a type's Parse.
    /// </summary>
    public static FSharpMap<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> NoParsers
    {
      get { return MapModule.Empty<string, Func<ControlProperties, IniSection, FSharpOption<Control>>>(); }
    }

    public string Name
    {
      get { return name; }
    }

    public Rect Bounds
    {
      get { return bounds; }
    }

    public abstract string Type { get; }

    public abstract FSharpList<IniLine> ToIniSpecific(bool stripPaths);

    public abstract FSharpList<string> FilesSpecific { get; }

    public FSharpList<IniLine> ToIni(bool stripPaths)
    {
      string location = string.Join(",", new ControlFactory.ControlSerializeSequence(this, null, null, 0, null));
      return FSharpList<IniLine>.Cons(IniLine.NewData("type", Type), FSharpList<IniLine>.Cons(IniLine.NewData("Location", location), Operators.op_Append<IniLine>(baseElement.ToIni(stripPaths), ToIniSpecific(stripPaths))));
    }

    /// <summary>
    /// A section without a base element, a Location or a type gives None.
    /// </summary>
    internal static FSharpOption<Control> TryParse(IDictionary<string, Func<ControlProperties, IniSection, FSharpOption<Control>>> subTypeParsers, IniSection section)
    {
      Tuple<FSharpOption<DisplayElement>, IniSection> element = DisplayElement.TryParse(section);
      return OptionModule.Bind<DisplayElement, Control>(new ControlFactory.LocationSectionParser(subTypeParsers, element.Item2), element.Item1);
    }

    bool IEquatable<Control>.Equals(Control other)
    {
      return other != null && string.Equals(name, other.name) && bounds.Equals(other.bounds) && carNumber == other.carNumber
          && visible == other.visible && locked == other.locked && baseElement.Equals(other.baseElement);
    }

    public override int GetHashCode()
    {
      int hash = name == null ? 0 : name.GetHashCode();
      hash = -1640531527 + bounds.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + carNumber + (hash << 6) + (hash >> 2);
      hash = -1640531527 + (visible ? 1 : 0) + (hash << 6) + (hash >> 2);
      hash = -1640531527 + (locked ? 1 : 0) + (hash << 6) + (hash >> 2);
      return -1640531527 + baseElement.GetHashCode() + (hash << 6) + (hash >> 2);
    }
  }

  /// <summary>
  /// What every control has, handed to a type's Parse.
  /// </summary>
  [Serializable]
  public sealed class ControlProperties
  {
    public ControlProperties(string name, Rect bounds, int carNumber, bool visible, bool locked, DisplayElement baseElement)
    {
      Name = name;
      Bounds = bounds;
      CarNumber = carNumber;
      Visible = visible;
      Locked = locked;
      BaseElement = baseElement;
    }

    public string Name { get; private set; }
    public Rect Bounds { get; private set; }
    public int CarNumber { get; private set; }
    public bool Visible { get; private set; }
    public bool Locked { get; private set; }
    public DisplayElement BaseElement { get; private set; }
  }

  /// <summary>
  /// The type a control's Parse reads, its key in the parser table.
  /// </summary>
  [AttributeUsage(AttributeTargets.Method)]
  public sealed class ControlParserAttribute : Attribute
  {
    public ControlParserAttribute(string typeName)
    {
      TypeName = typeName;
    }

    public string TypeName { get; private set; }
  }

  /// <summary>
  /// A control of a type without a parser; it keeps its type and remaining lines to write them
  /// back.
  /// </summary>
  [Serializable]
  public sealed class UnknownControl : Control
  {
    internal readonly string type;
    internal readonly FSharpList<IniLine> lines;

    public UnknownControl(string name, Rect bounds, int carNumber, bool visible, bool locked, DisplayElement baseElement, string type, FSharpList<IniLine> lines)
      : base(name, bounds, carNumber, visible, locked, baseElement)
    {
      this.type = type;
      this.lines = lines;
    }

    public override string Type
    {
      get { return type; }
    }

    public override FSharpList<IniLine> ToIniSpecific(bool stripPaths)
    {
      return lines;
    }

    public override FSharpList<string> FilesSpecific
    {
      get { return FSharpList<string>.Empty; }
    }

    public override bool Equals(object obj)
    {
      UnknownControl other = obj as UnknownControl;
      return other != null && ((IEquatable<Control>)this).Equals(other) && string.Equals(type, other.type) && lines.Equals(other.lines);
    }

    public override int GetHashCode()
    {
      int hash = base.GetHashCode();
      hash = -1640531527 + (type == null ? 0 : type.GetHashCode()) + (hash << 6) + (hash >> 2);
      return -1640531527 + lines.GetHashCode() + (hash << 6) + (hash >> 2);
    }
  }
}
