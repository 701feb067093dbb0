''' <summary>
''' Bridges VB delegates and lists to the F# types that F#-side APIs expect, since VB has no direct
''' syntax for curried F# functions.
''' </summary>
Public Module FSharpHelper

#Region "FSharpList (F#'s immutable Linked List)"
    ''' <summary>
    ''' Prepends an item to an FSharpList
    ''' </summary>
    ''' <typeparam name="T">Type of items in the list</typeparam>
    ''' <param name="tail">FSharpList to be prepended</param>
    ''' <param name="head">Item to prepend</param>
    ''' <returns>FSharpList with head prefixed to tail</returns>
    ''' <remarks>FSharpList is immutable, so a new list is created and returned, instead of mutating the existing list.</remarks>
    Public Function Cons(Of T)(tail As Microsoft.FSharp.Collections.FSharpList(Of T), head As T) As Microsoft.FSharp.Collections.FSharpList(Of T)
        ' Takes the tail first, the reverse of FSharpList.Cons, so Cons([2; 3], 1) yields [1; 2;
        ' 3]. The original list is shared as the tail, not copied.
        Return Microsoft.FSharp.Collections.FSharpList(Of T).Cons(head, tail)
    End Function
#End Region

#Region "FSharpFunc (Wrapper for System.Func)"
#Region "ToFSharpFunc (C#'s Func to F#'s FSharpFunc)"
    ''' <summary>
    ''' Converts a System.Func object to F#'s FSharpFunc
    ''' </summary>
    ''' <typeparam name="TResult">Return type of function</typeparam>
    ''' <param name="func">Function to convert</param>
    ''' <returns>Equivalent FSharpFunc</returns>
    Public Function ToFSharpFunc(Of TResult)(func As System.Func(Of TResult)) As Microsoft.FSharp.Core.FSharpFunc(Of Microsoft.FSharp.Core.Unit, TResult)
        ' The Unit argument is discarded, and func runs on every invocation rather than once.
        Return Microsoft.FSharp.Core.FSharpFunc(Of Microsoft.FSharp.Core.Unit, TResult).FromConverter(Function(ignore) func.Invoke())
    End Function

    ''' <summary>
    ''' Converts a System.Func object to F#'s FSharpFunc
    ''' </summary>
    ''' <typeparam name="T">First argument type</typeparam>
    ''' <typeparam name="TResult">Return type</typeparam>
    ''' <param name="func">Function to convert</param>
    ''' <returns>Equivalent FSharpFunc</returns>
    Public Function ToFSharpFunc(Of T, TResult)(func As System.Func(Of T, TResult)) As Microsoft.FSharp.Core.FSharpFunc(Of T, TResult)
        ' FromConverter needs a Converter delegate, not a Func, so the lambda adapts one to the
        ' other. Each call still goes through func.
        Return Microsoft.FSharp.Core.FSharpFunc(Of T, TResult).FromConverter(Function(arg) func.Invoke(arg))
    End Function

    ''' <summary>
    ''' Converts a System.Func object to F#'s FSharpFunc
    ''' </summary>
    ''' <typeparam name="T1">First argument type</typeparam>
    ''' <typeparam name="T2">Second argument type</typeparam>
    ''' <typeparam name="TResult">Return type</typeparam>
    ''' <param name="func">Function to convert</param>
    ''' <returns>Equivalent FSharpFunc</returns>
    Public Function ToFSharpFunc(Of T1, T2, TResult)(func As System.Func(Of T1, T2, TResult)) As Microsoft.FSharp.Core.FSharpFunc(Of T1, Microsoft.FSharp.Core.FSharpFunc(Of T2, TResult))
        ' Curries func, maps the inner Func to an FSharpFunc, then wraps the outer one. func runs
        ' only once both arguments are supplied: for (x, y) => x - y, applying 5 and then 2 gives
        ' 3.
        Return ToFSharpFunc(Of T1, Microsoft.FSharp.Core.FSharpFunc(Of T2, TResult))(Compose(Of T1, System.Func(Of T2, TResult), Microsoft.FSharp.Core.FSharpFunc(Of T2, TResult))(Curry(Of T1, T2, TResult)(func), New System.Func(Of System.Func(Of T2, TResult), Microsoft.FSharp.Core.FSharpFunc(Of T2, TResult))(AddressOf ToFSharpFunc(Of T2, TResult))))
    End Function

    ''' <summary>
    ''' Converts a System.Func object to F#'s FSharpFunc
    ''' </summary>
    ''' <typeparam name="T1">First argument type</typeparam>
    ''' <typeparam name="T2">Second argument type</typeparam>
    ''' <typeparam name="T3">Third argument type</typeparam>
    ''' <typeparam name="TResult">Return type</typeparam>
    ''' <param name="func">Function to convert</param>
    ''' <returns>Equivalent FSharpFunc</returns>
    Public Function ToFSharpFunc(Of T1, T2, T3, TResult)(func As System.Func(Of T1, T2, T3, TResult)) As Microsoft.FSharp.Core.FSharpFunc(Of T1, Microsoft.FSharp.Core.FSharpFunc(Of T2, Microsoft.FSharp.Core.FSharpFunc(Of T3, TResult)))
        ' Same pattern as the two-argument overload. The remaining two parameters are handed to
        ' that overload, so every level becomes a one-argument FSharpFunc.
        Return ToFSharpFunc(Of T1, Microsoft.FSharp.Core.FSharpFunc(Of T2, Microsoft.FSharp.Core.FSharpFunc(Of T3, TResult)))(Compose(Of T1, System.Func(Of T2, T3, TResult), Microsoft.FSharp.Core.FSharpFunc(Of T2, Microsoft.FSharp.Core.FSharpFunc(Of T3, TResult)))(Curry(Of T1, T2, T3, TResult)(func), New System.Func(Of System.Func(Of T2, T3, TResult), Microsoft.FSharp.Core.FSharpFunc(Of T2, Microsoft.FSharp.Core.FSharpFunc(Of T3, TResult)))(AddressOf ToFSharpFunc(Of T2, T3, TResult))))
    End Function
#End Region

#Region "Curry"
    ''' <summary>
    ''' Turn a function with two parameters into one with 1, which returns a function that accepts the second parameter
    ''' </summary>
    ''' <typeparam name="T1">Type of First Parameter</typeparam>
    ''' <typeparam name="T2">Type of Second Parameter</typeparam>
    ''' <typeparam name="TResult">Return type</typeparam>
    ''' <param name="func">2-parameter function to curry</param>
    ''' <returns>1-parameter function</returns>
    Public Function Curry(Of T1, T2, TResult)(func As System.Func(Of T1, T2, TResult)) As System.Func(Of T1, System.Func(Of T2, TResult))
        ' Each partial application captures its own arg1, so one curried result can be applied to
        ' several first arguments independently.
        Return New System.Func(Of T1, System.Func(Of T2, TResult))(Function(arg1) New System.Func(Of T2, TResult)(Function(arg2) func(arg1, arg2)))
    End Function

    ''' <summary>
    ''' Turn a function with three parameters into one with 1, which returns a function that accepts the remaining parameters
    ''' </summary>
    ''' <typeparam name="T1">Type of First Parameter</typeparam>
    ''' <typeparam name="T2">Type of Second Parameter</typeparam>
    ''' <typeparam name="T3">Type of Third Parameter</typeparam>
    ''' <typeparam name="TResult">Return type</typeparam>
    ''' <param name="func">3-parameter function to curry</param>
    ''' <returns>1-parameter function</returns>
    Public Function Curry(Of T1, T2, T3, TResult)(func As System.Func(Of T1, T2, T3, TResult)) As System.Func(Of T1, System.Func(Of T2, T3, TResult))
        ' Only the first parameter is split off. The other two stay together as a two-parameter
        ' Func for the caller to curry further.
        Return New System.Func(Of T1, System.Func(Of T2, T3, TResult))(Function(arg1) New System.Func(Of T2, T3, TResult)(Function(arg2, arg3) func(arg1, arg2, arg3)))
    End Function
#End Region

#Region "Compose"
    ''' <summary>
    ''' Compose 2 functions of single parameter
    ''' </summary>
    ''' <typeparam name="T">Type of first function's parameter</typeparam>
    ''' <typeparam name="TIntermediate">Type of sceond function's parameter/return type of the first.</typeparam>
    ''' <typeparam name="TResult">Return type of second function.</typeparam>
    ''' <param name="first">First function to execute</param>
    ''' <param name="second">Second function to execute</param>
    ''' <returns>New function that combines both</returns>
    Public Function Compose(Of T, TIntermediate, TResult)(first As System.Func(Of T, TIntermediate), second As System.Func(Of TIntermediate, TResult)) As System.Func(Of T, TResult)
        ' Nothing runs until the result is invoked. Then first runs before second, and an
        ' exception from either propagates to the caller.
        Return Function(arg) second.Invoke(first.Invoke(arg))
    End Function
#End Region
#End Region
End Module
