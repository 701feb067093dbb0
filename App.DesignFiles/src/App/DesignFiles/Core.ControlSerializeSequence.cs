using System.Collections.Generic;
using ZenroRo.WellaVan.Designer;

namespace App.DesignFiles {
  internal static partial class ControlFactory {
    internal sealed partial class ControlSerializeSequence {
      public ControlSerializeSequence(Control @this, string Element, IEnumerator<string> @enum, int State, string current) {
        this.@this = @this;
        this.Element = Element;
        this.@enum = @enum;
        this.State = State;
        this.current = current;
      }
    }
  }
}
