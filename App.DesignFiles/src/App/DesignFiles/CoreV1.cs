using System;
using System.Collections.Generic;
using System.Collections;
using Microsoft.FSharp.Core;
using ZenroRo.WellaVan.Designer;

namespace App.DesignFiles {
    /// <summary>
    /// Helpers for demo-mode settings: field-by-field ordering, hashing and equality for
    /// DemoProperties, and a chain of closures that reads a settings section one key at a time.
    /// </summary>
    internal static class DemoPropertyOps {
        /// <summary>
        /// Second half of the ordering: floorAccelerationTime, messageShowTime,
        /// timeBetweenMessages, floors, then messages. The first field that differs decides.
        /// Callers must test only the sign, because string.CompareOrdinal can return any magnitude.
        /// </summary>
        internal static int CompareDemoProperties(DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            int num = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.floorAccelerationTime, obj.floorAccelerationTime);
            if (num < 0)
            {
                return num;
            }
            else
            {
                if (num > 0)
                {
                    return num;
                }
                int num1 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.messageShowTime, obj.messageShowTime);
                if (num1 < 0)
                {
                    return num1;
                }
                else
                {
                    if (num1 > 0)
                    {
                        return num1;
                    }
                    else
                    {
                        int num2 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.timeBetweenMessages, obj.timeBetweenMessages);
                        if (num2 < 0)
                        {
                            return num2;
                        }
                        else
                        {
                            if (num2 > 0)
                            {
                                return num2;
                            }
                            else
                            {
                                int num3;
                                IComparer genericComparer = LanguagePrimitives.GenericComparer;
                                // Ordinal comparison goes by character codes, not culture or
                                // number. For example, "10" sorts before "9" because '1' < '9',
                                // and a null string sorts before any non-null one.
                                num3 = string.CompareOrdinal(_this.floors, obj.floors);
                                if (num3 < 0)
                                {
                                    return num3;
                                }
                                else
                                {
                                    if (num3 > 0)
                                    {
                                        return num3;
                                    }
                                    else
                                    {
                                        genericComparer = LanguagePrimitives.GenericComparer;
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
        /// Full ordering entry point. It compares maxScan, minFloorRun, floorRunTime and
        /// floorStopTime, then hands ties to CompareDemoProperties. Changing the field order here
        /// changes how lists of settings sort.
        /// </summary>
        internal static int CompareWithNumbers(DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            int num;
            IComparer genericComparer = LanguagePrimitives.GenericComparer;
            int num1 = _this.maxScan;
            int num2 = obj.maxScan;
            // The integer fields are compared directly rather than subtracted, so extreme values
            // cannot overflow into the wrong sign.
            num = num1<num2  ? -1 : (num1 > num2  ? 1 : 0);
            if (num < 0)
            {
                return num;
            }
            else
            {
                if (num > 0)
                {
                    return num;
                }
                else
                {
                    genericComparer = LanguagePrimitives.GenericComparer;
                    num2 = _this.minFloorRun;
                    int num4 = obj.minFloorRun;
                    int num5 = num2<num4  ? -1 : (num2 > num4  ? 1 : 0);
                    num4 = num5;
                    // num4 is already -1, 0 or 1, so this leaves it in that range.
                    num1 = num4 > default(int) ? 1 : num4;
                    if (num1 < 0)
                    {
                        return num1;
                    }
                    else
                    {
                        if (num1 > 0)
                        {
                            return num1;
                        }
                        else
                        {
                            num2 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.floorRunTime, obj.floorRunTime);
                            if (num2 < 0)
                            {
                                return num2;
                            }
                            else
                            {
                                if (num2 > 0)
                                {
                                    return num2;
                                }
                                else
                                {
                                    num4 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(LanguagePrimitives.GenericComparer, _this.floorStopTime, obj.floorStopTime);
                                    if (num4 < 0)
                                    {
                                        return num4;
                                    }
                                    else
                                    {
                                        if (num4 > 0)
                                        {
                                            return num4;
                                        }
                                        else
                                        {
                                            // Only reached when all four leading fields are equal.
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
        /// Same field order as CompareDemoProperties, but the TimeSpan fields go through the
        /// supplied comparer. The string fields stay ordinal whatever comparer is passed.
        /// </summary>
        internal static int CompareWithComparer(IComparer comp, DemoProperties _this, DemoProperties objTemp, Unit unitVar)
        {
            int num = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.floorAccelerationTime, objTemp.floorAccelerationTime);
            if (num < 0)
            {
                return num;
            }
            else
            {
                if (num > 0)
                {
                    return num;
                }
                else
                {
                    int num1 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.messageShowTime, objTemp.messageShowTime);
                    if (num1 < 0)
                    {
                        return num1;
                    }
                    else
                    {
                        if (num1 > 0)
                        {
                            return num1;
                        }
                        else
                        {
                            int num2 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.timeBetweenMessages, objTemp.timeBetweenMessages);
                            if (num2 < 0)
                            {
                                return num2;
                            }
                            else
                            {
                                if (num2 > 0)
                                {
                                    return num2;
                                }
                                else
                                {
                                    // comp is not consulted for strings, so a custom comparer
                                    // cannot change how floors or messages order.
                                    int num3 = string.CompareOrdinal(_this.floors, objTemp.floors);
                                    if (num3 < 0)
                                    {
                                        return num3;
                                    }
                                    else
                                    {
                                        if (num3 > 0)
                                        {
                                            return num3;
                                        }
                                        else
                                        {
                                            return string.CompareOrdinal(_this.messages, objTemp.messages);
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
        /// Comparer-taking twin of CompareWithNumbers, with the same field order. Keep the two in
        /// step when adding a field.
        /// </summary>
        internal static int CompareNumbersWithComparer(IComparer comp, DemoProperties _this, DemoProperties objTemp, Unit unitVar)
        {
            int num;
            int num1 = _this.maxScan;
            int num2 = objTemp.maxScan;
            num = num1 < num2 ? -1 : (num1 > num2 ? 1 : 0);
            if (num < 0)
            {
                return num;
            }
            else
            {
                if (num > 0)
                {
                    return num;
                }
                else
                {
                    num2 = _this.minFloorRun;
                    int num3 = objTemp.minFloorRun;
                    int num4 = num2<num3  ? -1 : (num2 > num3  ? 1 : 0);
                    num2 = num4 > default(int) ? 1 : num4;
                    if (num2 < 0)
                    {
                        return num2;
                    }
                    else
                    {
                        if (num2 > 0)
                        {
                            return num2;
                        }
                        else
                        {
                            num3 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.floorRunTime, objTemp.floorRunTime);
                            if (num3 < 0)
                            {
                                return num3;
                            }
                            else
                            {
                                if (num3 > 0)
                                {
                                    return num3;
                                }
                                else
                                {
                                    num4 = LanguagePrimitives.HashCompare.GenericComparisonWithComparerIntrinsic<TimeSpan>(comp, _this.floorStopTime, objTemp.floorStopTime);
                                    if (num4 < 0)
                                    {
                                        return num4;
                                    }
                                    else
                                    {
                                        if (num4 > 0)
                                        {
                                            return num4;
                                        }
                                        else
                                        {
                                            // Ties on the leading fields fall through to the
                                            // remaining fields with the same comparer.
                                            return CompareWithComparer(comp, _this, objTemp, null);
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
        /// Each field is folded in as num = C + (h + (num &lt;&lt; 6) + (num &gt;&gt; 2)), where C
        /// is the constant below. The order runs from messages to minScan, and reordering the lines
        /// changes every hash. Arithmetic wraps silently on overflow, and &gt;&gt; sign-extends
        /// negative values.
        /// </summary>
        internal static int GetHashWithComparer(IEqualityComparer comp, DemoProperties _this, Unit unitVar)
        {
            int num = 0;
            // With num = 0 and messages null, h = 0, so the first step gives num = -1640531527.
            int num1 = -1640531527;
            string messages = _this.messages;
            int num2;
            // A null string contributes 0. string.GetHashCode can differ between runtime builds,
            // so this value should not be stored in a file.
            num2 = messages != null ? messages.GetHashCode() : 0;
            num = num1 + (num2 + (num << 6) + (num >> 2));
            int num3 = -1640531527;
            string floors = _this.floors;
            int num4;
            num4 = floors != null ? floors.GetHashCode() : 0;
            num = num3 + (num4 + (num << 6) + (num >> 2));
            // The TimeSpan fields are hashed through comp, while the string fields above use their
            // own GetHashCode.
            num = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.timeBetweenMessages) + (num << 6) + (num >> 2));
            num = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.messageShowTime) + (num << 6) + (num >> 2));
            num = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.floorAccelerationTime) + (num << 6) + (num >> 2));
            num = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.floorStopTime) + (num << 6) + (num >> 2));
            num = -1640531527 + (LanguagePrimitives.HashCompare.GenericHashWithComparerIntrinsic<TimeSpan>(comp, _this.floorRunTime) + (num << 6) + (num >> 2));
            // The integer fields feed in their raw values.
            num = -1640531527 + (_this.minFloorRun + (num << 6) + (num >> 2));
            num = -1640531527 + (_this.maxScan + (num << 6) + (num >> 2));
            num = -1640531527 + (_this.minScan + (num << 6) + (num >> 2));
            return num;
        }
        /// <summary>
        /// Comparer-aware equality. It checks maxScan through messages and stops at the first
        /// mismatch; minScan is not among the fields tested.
        /// </summary>
        internal static bool EqualsWithComparer(DemoProperties _this, DemoProperties that, IEqualityComparer comp, Unit unitVar)
        {
            // Static string.Equals treats two nulls as equal and null against non-null as unequal,
            // so no null check is needed.
            return _this.maxScan == that.maxScan ? _this.minFloorRun == that.minFloorRun ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.floorRunTime, that.floorRunTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.floorStopTime, that.floorStopTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.floorAccelerationTime, that.floorAccelerationTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.messageShowTime, that.messageShowTime) ? LanguagePrimitives.HashCompare.GenericEqualityWithComparerIntrinsic<TimeSpan>(comp, _this.timeBetweenMessages, that.timeBetweenMessages) ? string.Equals(_this.floors, that.floors) ? string.Equals(_this.messages, that.messages) : false : false : false : false : false : false : false : false;
        }
        /// <summary>
        /// Default equality over every field, starting with minScan, and false at the first
        /// mismatch.
        /// </summary>
        internal static bool EqualsDefault(DemoProperties _this, DemoProperties obj, Unit unitVar)
        {
            return _this.minScan == obj.minScan ? _this.maxScan == obj.maxScan ? _this.minFloorRun == obj.minFloorRun ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.floorRunTime, obj.floorRunTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.floorStopTime, obj.floorStopTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.floorAccelerationTime, obj.floorAccelerationTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.messageShowTime, obj.messageShowTime) ? LanguagePrimitives.HashCompare.GenericEqualityERIntrinsic<TimeSpan>(_this.timeBetweenMessages, obj.timeBetweenMessages) ? string.Equals(_this.floors, obj.floors) ? string.Equals(_this.messages, obj.messages) : false : false : false : false : false : false : false : false : false;
        }

        /// <summary>
        /// Last link of the reader chain. It only runs once every earlier key has been found, so it
        /// always yields Some.
        /// </summary>
        [Serializable]
        internal class BuildProperties : FSharpFunc<string, FSharpOption<DemoProperties>> {
            public int minScan;

            public int maxScan;

            public int minFloorRun;

            public int floorRunTime;

            public int floorStopTime;

            public int floorAcDcTime;

            public int priorityOnTime;

            public int priorityOffTime;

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
            /// FloorAcDcTime is read in seconds, while the run, stop and priority times are read in
            /// milliseconds. For example, FloorRunTime 1500 becomes 1.5 s and FloorAcDcTime 2
            /// becomes 2 s. Even int.MaxValue seconds stays within TimeSpan's range, and negative
            /// numbers give negative spans.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(string validMessages) {
                return FSharpOption<DemoProperties>.Some(new DemoProperties(minScan, maxScan, minFloorRun, TimeSpan.FromMilliseconds((double)floorRunTime), TimeSpan.FromMilliseconds((double)floorStopTime), TimeSpan.FromSeconds((double)floorAcDcTime), TimeSpan.FromMilliseconds((double)priorityOnTime), TimeSpan.FromMilliseconds((double)priorityOffTime), validFloors, validMessages));
            }
        }

        /// <summary>
        /// Receives the ValidFloors text and looks up ValidMessages. If that key is absent, the
        /// whole result is None.
        /// </summary>
        [Serializable]
        internal class BindValidMessages : FSharpFunc<string, FSharpOption<DemoProperties>> {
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

            public override FSharpOption<DemoProperties> Invoke(string validFloors) {
                // Option.Bind calls BuildProperties only when ValidMessages is present. Otherwise
                // it returns None without building anything.
                return OptionModule.Bind<string, DemoProperties>(new BuildProperties(minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime, priorityOnTime, priorityOffTime, validFloors), section.TryFindData("ValidMessages"));
            }
        }

        /// <summary>
        /// Receives PriorityOffTime and looks up the ValidFloors string.
        /// </summary>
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
            /// The section is carried down the chain so each link can read the next key from the
            /// same section.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int priorityOffTime) {
                return OptionModule.Bind<string, DemoProperties>(new BindValidMessages(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime, priorityOnTime, priorityOffTime), section.TryFindData("ValidFloors"));
            }
        }

        /// <summary>
        /// Receives PriorityOnTime and looks up PriorityOffTime.
        /// </summary>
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

            public override FSharpOption<DemoProperties> Invoke(int priorityOnTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindValidFloors(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime, priorityOnTime), section.TryFindNumber("PriorityOffTime"));
            }
        }

        /// <summary>
        /// Receives FloorAcDcTime and looks up PriorityOnTime.
        /// </summary>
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

            public override FSharpOption<DemoProperties> Invoke(int floorAcDcTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindPriorityOffTime(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime, floorAcDcTime), section.TryFindNumber("PriorityOnTime"));
            }
        }

        /// <summary>
        /// Receives FloorStopTime and looks up FloorAcDcTime.
        /// </summary>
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

            public override FSharpOption<DemoProperties> Invoke(int floorStopTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindPriorityOnTime(section, minScan, maxScan, minFloorRun, floorRunTime, floorStopTime), section.TryFindNumber("FloorAcDcTime"));
            }
        }

        /// <summary>
        /// Receives FloorRunTime and looks up FloorStopTime.
        /// </summary>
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

            public override FSharpOption<DemoProperties> Invoke(int floorRunTime) {
                return OptionModule.Bind<int, DemoProperties>(new BindFloorAcDcTime(section, minScan, maxScan, minFloorRun, floorRunTime), section.TryFindNumber("FloorStopTime"));
            }
        }

        /// <summary>
        /// Receives the MinFloorRun value and looks up FloorRunTime.
        /// </summary>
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

            public override FSharpOption<DemoProperties> Invoke(int minFloorRun) {
                return OptionModule.Bind<int, DemoProperties>(new BindFloorStopTime(section, minScan, maxScan, minFloorRun), section.TryFindNumber("FloorRunTime"));
            }
        }

        /// <summary>
        /// Receives MaxScanSlot and looks up MinFloorRun.
        /// </summary>
        [Serializable]
        internal class BindMinFloorRun : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            public int minScan;

            internal BindMinFloorRun(IniSection section, int minScan) {
                this.section = section;
                this.minScan = minScan;
            }

            public override FSharpOption<DemoProperties> Invoke(int maxScan) {
                return OptionModule.Bind<int, DemoProperties>(new BindFloorRunTime(section, minScan, maxScan), section.TryFindNumber("MinFloorRun"));
            }
        }

        /// <summary>
        /// First link of the reader chain. Each class is named for the key it looks up, and its
        /// Invoke argument is the value of the key before it. Keys are read in this order:
        /// MaxScanSlot, MinFloorRun, FloorRunTime, FloorStopTime, FloorAcDcTime, PriorityOnTime,
        /// PriorityOffTime, ValidFloors, ValidMessages. The first missing key ends the chain with
        /// None, and later keys are then never read.
        /// </summary>
        [Serializable]
        internal class BindMaxScanSlot : FSharpFunc<int, FSharpOption<DemoProperties>> {
            public IniSection section;

            internal BindMaxScanSlot(IniSection section) {
                this.section = section;
            }

            /// <summary>
            /// Each closure copies the values gathered so far into fields. This keeps every link
            /// self-contained and serializable, and lets the next one be built without shared
            /// state.
            /// </summary>
            public override FSharpOption<DemoProperties> Invoke(int minScan) {
                return OptionModule.Bind<int, DemoProperties>(new BindMinFloorRun(section, minScan), section.TryFindNumber("MaxScanSlot"));
            }
        }
    }

    internal static class ImageItems {
        /// <summary>
        /// Selector that returns an image's item as an option. Image carries None when it has no
        /// item.
        /// </summary>
        [Serializable]
        internal class ImageItemSelector : FSharpFunc<Image, FSharpOption<string>> {
            internal ImageItemSelector() {
            }

            /// <summary>
            /// Accesses i directly, so a null image throws NullReferenceException instead of giving
            /// None.
            /// </summary>
            public override FSharpOption<string> Invoke(Image i) {
                return i.item;
            }
        }
    }
}
