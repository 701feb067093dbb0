/*
 * Compares, tests equality of and hashes DemoProperties values field by field, and builds one from
 * an IniSection through a chain of option-binding function objects. The compare methods walk the
 * fields in a fixed order and return the first nonzero result. The numeric-first pair hands a full
 * tie to the matching TimeSpan-and-string pair. The builder starts when a caller invokes
 * BindMaxScanSlot with minScan: each Bind step looks up one key and, on success, passes the value
 * to a new object that carries every value found so far. The first missing key ends the chain with
 * None; once ValidMessages is found, BuildProperties converts the integers to TimeSpans and
 * returns Some.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using Microsoft.FSharp.Core;
using ZenroRo.WellaVan.Designer;

namespace App.DesignFiles {
    internal static class DemoPropertyOps {
        /// <summary>
        /// Orders by floorAccelerationTime, then messageShowTime, then timeBetweenMessages, each
        /// through LanguagePrimitives.GenericComparer, then floors and messages ordinally, and
        /// returns at the first field that differs. Example: with equal acceleration and show times
        /// but timeBetweenMessages of 200 ms against 500 ms, the result is negative and neither
        /// string is read. unitVar is not read; callers in this file pass null.
        /// </summary>
        internal static int CompareDemoProperties(DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            // The < 0 and > 0 branches both return the value unchanged, so only a 0 falls through
            // to the next field; the same shape repeats for every field below.
            int accelerationOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.floorAccelerationTime, obj.floorAccelerationTime);
            if (accelerationOrder < 0)
            {
                return accelerationOrder;
            }
            else
            {
                if (accelerationOrder > 0)
                {
                    return accelerationOrder;
                }
                int showTimeOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.messageShowTime, obj.messageShowTime);
                if (showTimeOrder < 0)
                {
                    return showTimeOrder;
                }
                else
                {
                    if (showTimeOrder > 0)
                    {
                        return showTimeOrder;
                    }
                    else
                    {
                        // timeBetweenMessages is the last TimeSpan checked; after it the order
                        // moves on to the two strings.
                        int betweenMessagesOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.timeBetweenMessages, obj.timeBetweenMessages);
                        if (betweenMessagesOrder < 0)
                        {
                            return betweenMessagesOrder;
                        }
                        else
                        {
                            if (betweenMessagesOrder > 0)
                            {
                                return betweenMessagesOrder;
                            }
                            else
                            {
                                int floorsOrder;
                                // CompareOrdinal compares UTF-16 code units with no culture rules.
                                // A null string sorts before any non-null string, and two nulls
                                // are equal. Its result can be any negative or positive int, not
                                // only -1 or 1, so callers should test only its sign.
                                floorsOrder = string.CompareOrdinal(_this.floors, obj.floors);
                                if (floorsOrder < 0)
                                {
                                    return floorsOrder;
                                }
                                else
                                {
                                    if (floorsOrder > 0)
                                    {
                                        return floorsOrder;
                                    }
                                    else
                                    {
                                        // messages is the last tiebreaker, so its ordinal result
                                        // is returned as is, including 0 when every compared field
                                        // matches.
                                        return string.CompareOrdinal(_this.messages, obj.messages);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Orders by maxScan, then minFloorRun, then floorRunTime and floorStopTime, and on a full
        /// tie defers to CompareDemoProperties for the remaining TimeSpans and strings. Example:
        /// maxScan 4 against 6 returns -1 at once. Equal maxScan and minFloorRun, with floorRunTime
        /// 1 s against 1 s and floorStopTime 3 s against 2 s, returns a positive value without
        /// reaching the strings.
        /// </summary>
        internal static int CompareWithNumbers(DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            int maxScanOrder;
            int thisMaxScan = _this.maxScan;
            int otherMaxScan = obj.maxScan;
            // Two comparisons are used instead of a subtraction, so values near int.MinValue or
            // int.MaxValue cannot overflow into the wrong sign; the result is always -1, 0 or 1.
            maxScanOrder = thisMaxScan<otherMaxScan  ? -1 : (thisMaxScan > otherMaxScan  ? 1 : 0);
            if (maxScanOrder < 0)
            {
                return maxScanOrder;
            }
            else
            {
                if (maxScanOrder > 0)
                {
                    return maxScanOrder;
                }
                else
                {
                    int thisMinFloorRun = _this.minFloorRun;
                    int otherMinFloorRun = obj.minFloorRun;
                    int minFloorRunOrder = thisMinFloorRun<otherMinFloorRun  ? -1 : (thisMinFloorRun > otherMinFloorRun  ? 1 : 0);
                    // minFloorRunOrder is already -1, 0 or 1, so this leaves it in that range.
                    minFloorRunOrder = minFloorRunOrder > default(int) ? 1 : minFloorRunOrder;
                    if (minFloorRunOrder < 0)
                    {
                        return minFloorRunOrder;
                    }
                    else
                    {
                        if (minFloorRunOrder > 0)
                        {
                            return minFloorRunOrder;
                        }
                        else
                        {
                            // floorRunTime and floorStopTime go through the default
                            // GenericComparer here; the overload that takes an IComparer uses the
                            // caller's comparer instead.
                            int runTimeOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.floorRunTime, obj.floorRunTime);
                            if (runTimeOrder < 0)
                            {
                                return runTimeOrder;
                            }
                            else
                            {
                                if (runTimeOrder > 0)
                                {
                                    return runTimeOrder;
                                }
                                else
                                {
                                    int stopTimeOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.floorStopTime, obj.floorStopTime);
                                    if (stopTimeOrder < 0)
                                    {
                                        return stopTimeOrder;
                                    }
                                    else
                                    {
                                        if (stopTimeOrder > 0)
                                        {
                                            return stopTimeOrder;
                                        }
                                        else
                                        {
                                            // Reached only when maxScan, minFloorRun, floorRunTime
                                            // and floorStopTime all tie; null fills the unused
                                            // Unit parameter.
                                            return CompareDemoProperties(_this, obj, null);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Same field order and string rules as CompareDemoProperties, but the three TimeSpans are
        /// compared through comp. floors and messages are still compared ordinally, whatever comp
        /// is.
        /// </summary>
        internal static int CompareWithComparer(IComparer comp, DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            int accelerationOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.floorAccelerationTime, obj.floorAccelerationTime);
            if (accelerationOrder < 0)
            {
                return accelerationOrder;
            }
            else
            {
                if (accelerationOrder > 0)
                {
                    return accelerationOrder;
                }
                else
                {
                    int showTimeOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.messageShowTime, obj.messageShowTime);
                    if (showTimeOrder < 0)
                    {
                        return showTimeOrder;
                    }
                    else
                    {
                        if (showTimeOrder > 0)
                        {
                            return showTimeOrder;
                        }
                        else
                        {
                            int betweenMessagesOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.timeBetweenMessages, obj.timeBetweenMessages);
                            if (betweenMessagesOrder < 0)
                            {
                                return betweenMessagesOrder;
                            }
                            else
                            {
                                if (betweenMessagesOrder > 0)
                                {
                                    return betweenMessagesOrder;
                                }
                                else
                                {
                                    // The strings never pass through comp, so a culture-aware or
                                    // case-insensitive comparer has no effect on them.
                                    int floorsOrder = string.CompareOrdinal(_this.floors, obj.floors);
                                    if (floorsOrder < 0)
                                    {
                                        return floorsOrder;
                                    }
                                    else
                                    {
                                        if (floorsOrder > 0)
                                        {
                                            return floorsOrder;
                                        }
                                        else
                                        {
                                            return string.CompareOrdinal(_this.messages, obj.messages);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Counterpart of CompareWithNumbers that routes floorRunTime and floorStopTime through
        /// comp. On a full tie it hands comp on to CompareWithComparer, so every TimeSpan in the
        /// ordering uses the same comparer.
        /// </summary>
        internal static int CompareNumbersWithComparer(IComparer comp, DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            int maxScanOrder;
            int thisMaxScan = _this.maxScan;
            int otherMaxScan = obj.maxScan;
            // maxScan and minFloorRun are compared directly as ints, so comp has no say over them.
            maxScanOrder = thisMaxScan < otherMaxScan ? -1 : (thisMaxScan > otherMaxScan ? 1 : 0);
            if (maxScanOrder < 0)
            {
                return maxScanOrder;
            }
            else
            {
                if (maxScanOrder > 0)
                {
                    return maxScanOrder;
                }
                else
                {
                    int thisMinFloorRun = _this.minFloorRun;
                    int otherMinFloorRun = obj.minFloorRun;
                    int minFloorRunOrder = thisMinFloorRun<otherMinFloorRun  ? -1 : (thisMinFloorRun > otherMinFloorRun  ? 1 : 0);
                    minFloorRunOrder = minFloorRunOrder > default(int) ? 1 : minFloorRunOrder;
                    if (minFloorRunOrder < 0)
                    {
                        return minFloorRunOrder;
                    }
                    else
                    {
                        if (minFloorRunOrder > 0)
                        {
                            return minFloorRunOrder;
                        }
                        else
                        {
                            // From here on, TimeSpans use comp rather than
                            // LanguagePrimitives.GenericComparer, which is the only difference
                            // from CompareWithNumbers.
                            int runTimeOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.floorRunTime, obj.floorRunTime);
                            if (runTimeOrder < 0)
                            {
                                return runTimeOrder;
                            }
                            else
                            {
                                if (runTimeOrder > 0)
                                {
                                    return runTimeOrder;
                                }
                                else
                                {
                                    int stopTimeOrder = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.floorStopTime, obj.floorStopTime);
                                    if (stopTimeOrder < 0)
                                    {
                                        return stopTimeOrder;
                                    }
                                    else
                                    {
                                        if (stopTimeOrder > 0)
                                        {
                                            return stopTimeOrder;
                                        }
                                        else
                                        {
                                            // Passing comp along keeps the tiebreak consistent
                                            // with the fields already compared above.
                                            return CompareWithComparer(comp, _this, obj, null);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Each field is folded in as hash = C + (h + (hash &lt;&lt; 6) + (hash &gt;&gt; 2)), where C
        /// is the constant below. The order runs from messages to minScan, and reordering the lines
        /// changes every hash. Arithmetic wraps silently on overflow, and &gt;&gt; sign-extends
        /// negative values.
        /// </summary>
        internal static int GetHashWithComparer(IEqualityComparer comp, DemoProperties _this, Unit unitVar)
        {
            int hash = 0;
            // With hash = 0 and messages null, h = 0, so the first step gives hash = -1640531527.
            string messages = _this.messages;
            int messagesHash;
            // A null messages string contributes 0. String hashes come from string.GetHashCode,
            // not from comp; on .NET Core and later these differ between processes, so the result
            // should not be stored or compared across runs.
            messagesHash = messages != null ? messages.GetHashCode() : 0;
            hash = -1640531527 + (messagesHash + (hash << 6) + (hash >> 2));
            string floors = _this.floors;
            int floorsHash;
            floorsHash = floors != null ? floors.GetHashCode() : 0;
            // floors follows the same null-to-0 rule as messages.
            hash = -1640531527 + (floorsHash + (hash << 6) + (hash >> 2));
            // The five TimeSpans are hashed through comp, so a comparer that treats two TimeSpans
            // as equal must also give them equal hashes for this method to agree with
            // EqualsWithComparer.
            hash = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.timeBetweenMessages) + (hash << 6) + (hash >> 2));
            hash = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.messageShowTime) + (hash << 6) + (hash >> 2));
            hash = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.floorAccelerationTime) + (hash << 6) + (hash >> 2));
            hash = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.floorStopTime) + (hash << 6) + (hash >> 2));
            hash = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.floorRunTime) + (hash << 6) + (hash >> 2));
            // The three ints are added as their own values, without comp, and the later shifts
            // spread each one into the higher bits.
            hash = -1640531527 + (_this.minFloorRun + (hash << 6) + (hash >> 2));
            hash = -1640531527 + (_this.maxScan + (hash << 6) + (hash >> 2));
            hash = -1640531527 + (_this.minScan + (hash << 6) + (hash >> 2));
            return hash;
        }
        /// <summary>
        /// Tests the fields with nested conditionals and returns false at the first mismatch. The
        /// order is maxScan, minFloorRun, the five TimeSpans through comp, then floors and
        /// messages. The static string.Equals is ordinal, treats two nulls as equal and a null and
        /// a non-null as different, so null string fields cannot throw.
        /// </summary>
        internal static bool EqualsWithComparer(DemoProperties _this, DemoProperties that, IEqualityComparer comp, Unit unitVar)
        {
            return _this.maxScan == that.maxScan ? _this.minFloorRun == that.minFloorRun ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.floorRunTime, that.floorRunTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.floorStopTime, that.floorStopTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.floorAccelerationTime, that.floorAccelerationTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.messageShowTime, that.messageShowTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.timeBetweenMessages, that.timeBetweenMessages) ? string.Equals(_this.floors, that.floors) ? string.Equals(_this.messages, that.messages) : false : false : false : false : false : false : false : false;
        }
        /// <summary>
        /// Like EqualsWithComparer, but it first checks minScan and then compares the TimeSpans
        /// with GenericEqualityERIntrinsic instead of a passed comparer; for TimeSpan values this
        /// comes down to TimeSpan.Equals.
        /// </summary>
        internal static bool EqualsDefault(DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            return _this.minScan == obj.minScan ? _this.maxScan == obj.maxScan ? _this.minFloorRun == obj.minFloorRun ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.floorRunTime, obj.floorRunTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.floorStopTime, obj.floorStopTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.floorAccelerationTime, obj.floorAccelerationTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.messageShowTime, obj.messageShowTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.timeBetweenMessages, obj.timeBetweenMessages) ? string.Equals(_this.floors, obj.floors) ? string.Equals(_this.messages, obj.messages) : false : false : false : false : false : false : false : false : false;
        }

        [Serializable]
        internal class BuildProperties : FSharpFunc<string, FSharpOption<DemoProperties>> {
            public int minScan;

            public int maxScan;

            public int minFloorRun;

            /// <summary>
            /// Raw integer from FloorRunTime; Invoke reads it as milliseconds.
            /// </summary>
            public int floorRunTime;

            public int floorStopTime;

            /// <summary>
            /// Unlike the other timing fields, Invoke reads this one as seconds.
            /// </summary>
            public int floorAcDcTime;

            public int priorityOnTime;

            public int priorityOffTime;

            /// <summary>
            /// ValidFloors text, passed to DemoProperties unchanged.
            /// </summary>
            public string validFloors;

            internal BuildProperties(int minScan, int maxScan, int minFloorRun, int floorRunTime, int floorStopTime, int floorAcDcTime, int priorityOnTime, int priorityOffTime, string validFloors) {
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
                this.floorRunTime = floorRunTime;
                this.floorStopTime = floorStopTime;
                this.floorAcDcTime = floorAcDcTime;
                this.priorityOnTime = priorityOnTime;
                this.priorityOffTime = priorityOffTime;
                this.validFloors = validFloors;
            }

            /// <summary>
            /// Always returns Some, so once the chain reaches here it cannot fail. floorAcDcTime
            /// becomes seconds and the other four timing values become milliseconds: floorRunTime
            /// 1500 gives 1.5 s, while floorAcDcTime 3 gives 3 s. Casting an int to double is
            /// exact, and int.MaxValue seconds is about 24,855 days, well inside TimeSpan's range,
            /// so none of these conversions can overflow.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(string validMessages) {
                return FSharpOption<DemoProperties>.Some(new DemoProperties(minScan, maxScan, minFloorRun, TimeSpan.FromMilliseconds((double)floorRunTime), TimeSpan.FromMilliseconds((double)floorStopTime), TimeSpan.FromSeconds((double)floorAcDcTime), TimeSpan.FromMilliseconds((double)priorityOnTime), TimeSpan.FromMilliseconds((double)priorityOffTime), validFloors, validMessages));
            }
        }

        [Serializable]
        internal class BindValidMessages : FSharpFunc<string, FSharpOption<DemoProperties>> {
            /// <summary>
            /// The same section object is handed down every step, so all keys come from one
            /// section.
            /// </summary>
            public IniSection section;

            public int minScan;

            public int maxScan;

            public int minFloorRun;

            public int floorRunTime;

            public int floorStopTime;

            public int floorAcDcTime;

            public int priorityOnTime;

            public int priorityOffTime;

            internal BindValidMessages(IniSection section, int minScan, int maxScan, int minFloorRun, int floorRunTime, int floorStopTime, int floorAcDcTime, int priorityOnTime, int priorityOffTime) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
                this.floorRunTime = floorRunTime;
                this.floorStopTime = floorStopTime;
                this.floorAcDcTime = floorAcDcTime;
                this.priorityOnTime = priorityOnTime;
                this.priorityOffTime = priorityOffTime;
            }

            /// <summary>
            /// TryFindData yields a string option. OptionModule.Bind calls BuildProperties only
            /// when that option is Some and otherwise returns None directly. C# evaluates arguments
            /// left to right, so the BuildProperties object is created before the lookup, whether
            /// or not the key is found.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(string validFloors) {
                return OptionModule.Bind<string, DemoProperties>(new BuildProperties(minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime, priorityOnTime, priorityOffTime, validFloors), section.TryFindData("ValidMessages"));
            }
        }

        [Serializable]
        internal class BindValidFloors : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            public int maxScan;

            public int minFloorRun;

            public int floorRunTime;

            public int floorStopTime;

            public int floorAcDcTime;

            public int priorityOnTime;

            internal BindValidFloors(IniSection section, int minScan, int maxScan, int minFloorRun, int floorRunTime, int floorStopTime, int floorAcDcTime, int priorityOnTime) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
                this.floorRunTime = floorRunTime;
                this.floorStopTime = floorStopTime;
                this.floorAcDcTime = floorAcDcTime;
                this.priorityOnTime = priorityOnTime;
            }

            /// <summary>
            /// The chain switches from TryFindNumber to TryFindData here, so ValidFloors reaches
            /// the next step as a string rather than an int.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int priorityOffTime) {
                return OptionModule.Bind<string, DemoProperties>(new BindValidMessages(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime, priorityOnTime, priorityOffTime), section.TryFindData("ValidFloors"));
            }
        }

        [Serializable]
        internal class BindPriorityOffTime : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            public int maxScan;

            public int minFloorRun;

            public int floorRunTime;

            public int floorStopTime;

            public int floorAcDcTime;

            internal BindPriorityOffTime(IniSection section, int minScan, int maxScan, int minFloorRun, int floorRunTime, int floorStopTime, int floorAcDcTime) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
                this.floorRunTime = floorRunTime;
                this.floorStopTime = floorStopTime;
                this.floorAcDcTime = floorAcDcTime;
            }

            /// <summary>
            /// If PriorityOffTime is absent, Bind returns None and neither ValidFloors nor
            /// ValidMessages is looked up.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int priorityOnTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindValidFloors(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime, priorityOnTime), section.TryFindNumber("PriorityOffTime"));
            }
        }

        [Serializable]
        internal class BindPriorityOnTime : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            public int maxScan;

            public int minFloorRun;

            public int floorRunTime;

            public int floorStopTime;

            internal BindPriorityOnTime(IniSection section, int minScan, int maxScan, int minFloorRun, int floorRunTime, int floorStopTime) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
                this.floorRunTime = floorRunTime;
                this.floorStopTime = floorStopTime;
            }

            /// <summary>
            /// floorAcDcTime is still a plain int here; it becomes seconds only in BuildProperties.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int floorAcDcTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindPriorityOffTime(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime), section.TryFindNumber("PriorityOnTime"));
            }
        }

        [Serializable]
        internal class BindFloorAcDcTime : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            public int maxScan;

            public int minFloorRun;

            public int floorRunTime;

            internal BindFloorAcDcTime(IniSection section, int minScan, int maxScan, int minFloorRun, int floorRunTime) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
                this.floorRunTime = floorRunTime;
            }

            /// <summary>
            /// Each step adds the value it receives to the state it copies into the next object, so
            /// the argument count grows by one per step.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int floorStopTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindPriorityOnTime(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime), section.TryFindNumber("FloorAcDcTime"));
            }
        }

        [Serializable]
        internal class BindFloorStopTime : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            public int maxScan;

            public int minFloorRun;

            internal BindFloorStopTime(IniSection section, int minScan, int maxScan, int minFloorRun) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
                this.minFloorRun = minFloorRun;
            }

            /// <summary>
            /// A missing FloorStopTime stops the chain before any of the five later keys is read.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int floorRunTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindFloorAcDcTime(section, minScan, maxScan, minFloorRun, floorRunTime), section.TryFindNumber("FloorStopTime"));
            }
        }

        [Serializable]
        internal class BindFloorRunTime : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            public int maxScan;

            internal BindFloorRunTime(IniSection section, int minScan, int maxScan) {
                this.section = section;
                this.minScan = minScan;
                this.maxScan = maxScan;
            }

            /// <summary>
            /// The name gives the key looked up; the parameter is the value found one step earlier,
            /// here minFloorRun.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int minFloorRun) {
                return OptionModule.Bind<int, DemoProperties>(new BindFloorStopTime(section, minScan, maxScan, minFloorRun), section.TryFindNumber("FloorRunTime"));
            }
        }

        [Serializable]
        internal class BindMinFloorRun : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            internal BindMinFloorRun(IniSection section, int minScan) {
                this.section = section;
                this.minScan = minScan;
            }

            /// <summary>
            /// maxScan arrives from the MaxScanSlot lookup in BindMaxScanSlot.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int maxScan) {
                return OptionModule.Bind<int, DemoProperties>(new BindFloorRunTime(section, minScan, maxScan), section.TryFindNumber("MinFloorRun"));
            }
        }

        [Serializable]
        internal class BindMaxScanSlot : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            internal BindMaxScanSlot(IniSection section) {
                this.section = section;
            }

            /// <summary>
            /// The result is Some only if all nine keys are found; otherwise it is None from the
            /// first missing one, and later keys are never read.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int minScan) {
                return OptionModule.Bind<int, DemoProperties>(new BindMinFloorRun(section, minScan), section.TryFindNumber("MaxScanSlot"));
            }
        }
    }

    internal static class ImageItems {
        [Serializable]
        internal class ImageItemSelector : FSharpFunc<Image, FSharpOption<string>> {
            /// <summary>
            /// Holds no state, so one instance can serve any number of calls.
            /// </summary>
            internal ImageItemSelector() {
            }

            /// <summary>
            /// Returns the item option unchanged, whether Some or None; a null Image throws
            /// NullReferenceException on the field access.
            /// </summary>
            public override FSharpOption<string> Invoke(Image i) {
                return i.item;
            }
        }
    }
}
