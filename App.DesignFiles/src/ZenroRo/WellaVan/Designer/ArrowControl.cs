/*
 * Models an arrow display control with one image for each direction state (none, up, down, both)
 * and an ArrowSource. ToIniSpecific and FilesSpecific read these back through the None, Up, Down
 * and Both properties. Equals and GetHashCode add the same five values to the base Control's
 * identity.
 */
using System;
using System.Windows;
using App.DesignFiles;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer {
  [Serializable]
  public partial class ArrowControl : Control {
    internal Image up;
    /// <summary>
    /// Only ArrowSource.Travel turns the FollowTraveling flag on in the INI output; every other
    /// source writes it as false.
    /// </summary>
    internal ArrowSource source;
    internal Image none;
    internal Image down;
    internal Image both;

    public ArrowControl(
      string name,
      Rect bounds,
      int carNumber,
      bool visible,
      bool locked,
      DisplayElement baseElement,
      Image none,
      Image up,
      Image down,
      Image both,
      ArrowSource source)
      : base(name, bounds, carNumber, visible, locked, baseElement) {
      this.none = none;
      this.up = up;
      this.down = down;
      this.both = both;
      this.source = source;
    }

    /// <summary>
    /// Writes six lines in a fixed order: the four direction images (each rendered with
    /// stripPaths), then the FollowTraveling flag, then NoDisplay with an empty value. The result
    /// is a plain F# list built from the back with Cons.
    /// </summary>
    public override FSharpList<IniLine> ToIniSpecific(bool stripPaths) {
      return FSharpList<IniLine>.Cons(IniLine.NewData("NoDirection", this.None.ToString(stripPaths)), FSharpList<IniLine>.Cons(IniLine.NewData("UpDirection", this.Up.ToString(stripPaths)), FSharpList<IniLine>.Cons(IniLine.NewData("DwnDirection", this.Down.ToString(stripPaths)), FSharpList<IniLine>.Cons(IniLine.NewData("BothDirection", this.Both.ToString(stripPaths)), FSharpList<IniLine>.Cons(IniLine.NewFlag("FollowTraveling", this.Source == ArrowSource.Travel), FSharpList<IniLine>.Cons(IniLine.NewData("NoDisplay", ""), FSharpList<IniLine>.Empty))))));
    }

    public override FSharpList<string> FilesSpecific {
      get {
        // Keeps image order None, Up, Down, Both; an image contributes a file name only when
        // ImageItemSelector returns Some for it, so the list can hold zero to four names.
        return ListModule.Choose<Image, string>(new ImageItems.ImageItemSelector(), FSharpList<Image>.Cons(this.None, FSharpList<Image>.Cons(this.Up, FSharpList<Image>.Cons(this.Down, FSharpList<Image>.Cons(this.Both, FSharpList<Image>.Empty)))));
      }
    }

    public override int GetHashCode() {
      int hash = base.GetHashCode();
      // Each step mixes the running hash with shifted copies of itself and adds the next field's
      // hash. Field order therefore matters: swapping the Up and Down images changes the result.
      // Integer overflow simply wraps.
      hash = -1640531527 + this.None.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.Up.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.Down.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.Both.GetHashCode() + (hash << 6) + (hash >> 2);
      hash = -1640531527 + this.Source.GetHashCode() + (hash << 6) + (hash >> 2);
      return hash;
    }

    public override bool Equals(object obj) {
      ArrowControl arrowControl = obj as ArrowControl;
      if (arrowControl != null) {
        ArrowControl rhs = arrowControl;
        // Short-circuits from the base Control comparison through the four images, compared
        // structurally, to Source. An argument that is not an ArrowControl, including null, gives
        // false.
        return ((IEquatable<Control>) this).Equals(rhs)
            && this.None.Equals(rhs.None, LanguagePrimitives.GenericEqualityComparer)
            && this.Up.Equals(rhs.Up, LanguagePrimitives.GenericEqualityComparer)
            && this.Down.Equals(rhs.Down, LanguagePrimitives.GenericEqualityComparer)
            && this.Both.Equals(rhs.Both, LanguagePrimitives.GenericEqualityComparer)
            && this.Source == rhs.Source;
      } else {
        return false;
      }
    }
  }
}
