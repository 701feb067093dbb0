using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.FSharp.Collections;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer.FSharp
{
  internal static class List2
  {
    /// <summary>
    /// Places each item at its index, with None where an index is missing: [(0,a); (2,c)] gives
    /// [Some a; None; Some c]. Of items sharing an index the first one wins.
    /// </summary>
    internal static FSharpList<FSharpOption<T>> fillGaps<T>(FSharpList<Tuple<int, T>> items)
    {
      List<FSharpOption<T>> result = new List<FSharpOption<T>>();
      foreach (Tuple<int, T> item in items.OrderBy(i => i.Item1))
      {
        if (item.Item1 < result.Count) continue;
        while (result.Count < item.Item1) result.Add(null);
        result.Add(FSharpOption<T>.Some(item.Item2));
      }
      return ListModule.OfSeq(result);
    }
  }
}
