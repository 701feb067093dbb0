using System.Globalization;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer.FSharp
{
  internal static class TryParser
  {
    /// <summary>
    /// Parses an invariant integer; None when the text is not one.
    /// </summary>
    internal static readonly FSharpFunc<string, FSharpOption<int>> Int32 = FSharpFunc<string, FSharpOption<int>>.FromConverter(s =>
    {
      int value;
      return int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out value) ? FSharpOption<int>.Some(value) : null;
    });
  }
}
