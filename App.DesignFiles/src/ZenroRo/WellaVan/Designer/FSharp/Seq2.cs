/*
 * Folds a sequence through a curried F# step function, lazily yielding each optional output and
 * then one value built from the last state. Nothing runs until the result is enumerated.
 */
using System;
using System.Collections.Generic;
using Microsoft.FSharp.Core;

namespace ZenroRo.WellaVan.Designer.FSharp
{
  internal static class Seq2
  {
    internal static IEnumerable<U> collapse<State, U, T>(FSharpFunc<State, U> final, FSharpFunc<FSharpOption<State>, FSharpFunc<T, Tuple<FSharpOption<State>, FSharpOption<U>>>> f, IEnumerable<T> items)
    {
      // None is null here, so if every step returns no state, nothing is yielded at the end.
      FSharpOption<State> state = null;
      foreach (T i in items)
      {
        // InvokeFast applies the curried f to both arguments at once.
        Tuple<FSharpOption<State>, FSharpOption<U>> result = FSharpFunc<FSharpOption<State>, T>.InvokeFast(f, state, i);
        state = result.Item1;
        FSharpOption<U> u = result.Item2;
        if (u != null) yield return u.Value;
      }
      // Ensure the final value is generated lazily
      if (state != null)
        yield return final.Invoke(state.Value);
    }

    internal static IEnumerable<U> collapse2<State, U, T>(FSharpFunc<State, U> final, FSharpFunc<State, FSharpFunc<T, Tuple<State, FSharpOption<U>>>> f, State seed, IEnumerable<T> items)
    {
      // Unlike collapse, a final value is always yielded, even for empty items, where it comes
      // from seed.
      State state = seed;
      foreach (T i in items)
      {
        Tuple<State, FSharpOption<U>> result = FSharpFunc<State, T>.InvokeFast(f, state, i);
        state = result.Item1;
        FSharpOption<U> u = result.Item2;
        if (u != null) yield return u.Value;
      }
      // Ensure the final value is generated lazily
      yield return final.Invoke(state);
    }
  }
}
