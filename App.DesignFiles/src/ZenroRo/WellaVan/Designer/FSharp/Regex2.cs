using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer.FSharp
{
  internal static class Regex2
  {
    /// <summary>
    /// Matches input against pattern; Some of the captured groups (without the whole match) or
    /// None when it does not match.
    /// </summary>
    internal static FSharpOption<FSharpList<string>> Captures(string pattern, string input)
    {
      Match m = Regex.Match(input, pattern);
      if (!m.Success) return null;
      return FSharpOption<FSharpList<string>>.Some(ListModule.OfSeq(m.Groups.Cast<Group>().Skip(1).Select(g => g.Value)));
    }
  }
}
