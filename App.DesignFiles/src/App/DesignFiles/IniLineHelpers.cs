/*
 * Gives structural ordering, equality and hashing for IniLine values, and small closure classes
 * that take indexed lines apart and put them back together. IniLine values are dispatched on Tag:
 * 0 Number (key, int), 1 Flag (key, bool), 2 Data (key, string), 3 Comment (text), 4 Whitespace
 * (text). The parsers match a line's key against keyStart through Regex2.Captures and turn it into
 * an (index, line) pair whose key is emptied or reduced to a captured name. LineMapAppender folds
 * those pairs into a map from index to lines, and ReversedListParser reverses each list before
 * parsing, because the appender stores lines newest first. PrefixedListMapper and
 * IndexedDataFactory go the other way, building keys from a prefix and an index.
 */
using System;
using System.Diagnostics;
using System.Linq;

namespace App.DesignFiles
{
	internal static class IniLineHelpers
	{
		/// <summary>
		/// Orders two lines of the same case: first by ordinal comparison of the key, then by the
		/// value. The Unit argument is never read. The magnitude of a non-zero result is not fixed,
		/// so callers should test only its sign.
		/// </summary>
		internal static int CompareLines(ZenroRo.WellaVan.Designer.IniLine @this, ZenroRo.WellaVan.Designer.IniLine obj, Microsoft.FSharp.Core.Unit unitVar)
		{
			int result;
			// The switch is on this line's case only, and obj is cast to that same case. Passing
			// two lines of different cases fails at the cast with InvalidCastException instead of
			// ordering them by tag.
			switch (@this.Tag)
			{
				case 0:
				{
					ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)obj;
					// A key difference is returned as string.CompareOrdinal gives it, which can be
					// any negative or positive number, not just -1 or 1.
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							int leftValue = left.item2;
							int rightValue = right.item2;
							// Comparing instead of subtracting keeps the result in -1..1 and
							// cannot overflow; for example, int.MinValue minus 1 would wrap to a
							// positive number.
							bool valueIsLess = leftValue < rightValue;
							if (valueIsLess)
							{
								result = -1;
							}
							else
							{
								result = ((leftValue > rightValue) ? 1 : 0);
							}
						}
					}
					break;
				}
				case 1:
				{
					ZenroRo.WellaVan.Designer.IniLine.Flag left = (ZenroRo.WellaVan.Designer.IniLine.Flag)@this;
					ZenroRo.WellaVan.Designer.IniLine.Flag right = (ZenroRo.WellaVan.Designer.IniLine.Flag)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							bool leftValue = left.item2;
							bool rightValue = right.item2;
							// Booleans are mapped to 0 and 1, so false sorts before true.
							bool valueIsLess = (leftValue ? 1 : 0) < (rightValue ? 1 : 0);
							if (valueIsLess)
							{
								result = -1;
							}
							else
							{
								// Only reached when leftValue is not below rightValue, so the
								// subtraction yields 0 (equal) or 1 (true against false).
								result = ((leftValue ? 1 : 0) - (rightValue ? 1 : 0));
							}
						}
					}
					break;
				}
				case 2:
				{
					ZenroRo.WellaVan.Designer.IniLine.Data left = (ZenroRo.WellaVan.Designer.IniLine.Data)@this;
					ZenroRo.WellaVan.Designer.IniLine.Data right = (ZenroRo.WellaVan.Designer.IniLine.Data)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							// Data lines with equal keys fall back to ordinal comparison of their
							// string values.
							result = string.CompareOrdinal(left.item2, right.item2);
						}
					}
					break;
				}
				case 3:
				{
					ZenroRo.WellaVan.Designer.IniLine.Comment left = (ZenroRo.WellaVan.Designer.IniLine.Comment)@this;
					ZenroRo.WellaVan.Designer.IniLine.Comment right = (ZenroRo.WellaVan.Designer.IniLine.Comment)obj;
					// Comment and Whitespace lines have a single text field, so their ordering is
					// plain ordinal string order.
					result = string.CompareOrdinal(left.item, right.item);
					break;
				}
				case 4:
				{
					ZenroRo.WellaVan.Designer.IniLine.Whitespace left = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)@this;
					ZenroRo.WellaVan.Designer.IniLine.Whitespace right = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)obj;
					result = string.CompareOrdinal(left.item, right.item);
					break;
				}
				default:
				{
					// Any tag outside 0..4 is treated as a Number line, both for the cast and for
					// the comparison.
					ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							int leftValue = left.item2;
							int rightValue = right.item2;
							bool valueIsLess = leftValue < rightValue;
							if (valueIsLess)
							{
								result = -1;
							}
							else
							{
								result = ((leftValue > rightValue) ? 1 : 0);
							}
						}
					}
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// Makes the same case-by-case comparison as CompareLines, step for step: ordinal key order
		/// first, then the value.
		/// </summary>
		internal static int CompareLinesOrdinal(ZenroRo.WellaVan.Designer.IniLine @this, ZenroRo.WellaVan.Designer.IniLine obj, Microsoft.FSharp.Core.Unit unitVar)
		{
			int result;
			switch (@this.Tag)
			{
				case 0:
				{
					ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							int leftValue = left.item2;
							int rightValue = right.item2;
							bool valueIsLess = leftValue < rightValue;
							if (valueIsLess)
							{
								result = -1;
							}
							else
							{
								result = ((leftValue > rightValue) ? 1 : 0);
							}
						}
					}
					break;
				}
				case 1:
				{
					ZenroRo.WellaVan.Designer.IniLine.Flag left = (ZenroRo.WellaVan.Designer.IniLine.Flag)@this;
					ZenroRo.WellaVan.Designer.IniLine.Flag right = (ZenroRo.WellaVan.Designer.IniLine.Flag)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							bool leftValue = left.item2;
							bool rightValue = right.item2;
							bool valueIsLess = (leftValue ? 1 : 0) < (rightValue ? 1 : 0);
							if (valueIsLess)
							{
								result = -1;
							}
							else
							{
								result = ((leftValue ? 1 : 0) - (rightValue ? 1 : 0));
							}
						}
					}
					break;
				}
				case 2:
				{
					ZenroRo.WellaVan.Designer.IniLine.Data left = (ZenroRo.WellaVan.Designer.IniLine.Data)@this;
					ZenroRo.WellaVan.Designer.IniLine.Data right = (ZenroRo.WellaVan.Designer.IniLine.Data)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							result = string.CompareOrdinal(left.item2, right.item2);
						}
					}
					break;
				}
				case 3:
				{
					ZenroRo.WellaVan.Designer.IniLine.Comment left = (ZenroRo.WellaVan.Designer.IniLine.Comment)@this;
					ZenroRo.WellaVan.Designer.IniLine.Comment right = (ZenroRo.WellaVan.Designer.IniLine.Comment)obj;
					result = string.CompareOrdinal(left.item, right.item);
					break;
				}
				case 4:
				{
					ZenroRo.WellaVan.Designer.IniLine.Whitespace left = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)@this;
					ZenroRo.WellaVan.Designer.IniLine.Whitespace right = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)obj;
					result = string.CompareOrdinal(left.item, right.item);
					break;
				}
				default:
				{
					ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)obj;
					int keyOrder = string.CompareOrdinal(left.item1, right.item1);
					bool isLess = keyOrder < 0;
					if (isLess)
					{
						result = keyOrder;
					}
					else
					{
						bool isGreater = keyOrder > 0;
						if (isGreater)
						{
							result = keyOrder;
						}
						else
						{
							int leftValue = left.item2;
							int rightValue = right.item2;
							bool valueIsLess = leftValue < rightValue;
							if (valueIsLess)
							{
								result = -1;
							}
							else
							{
								result = ((leftValue > rightValue) ? 1 : 0);
							}
						}
					}
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// Hashes a line by seeding with its tag and mixing in each field with the step h = C +
		/// field + (h &lt;&lt; 6) + (h &gt;&gt; 2), using a fixed constant C. The value is mixed in
		/// before the key. Arithmetic wraps in the default unchecked context. Lines that LinesEqual
		/// calls equal hash the same, because both use the same fields and ordinal string equality.
		/// </summary>
		internal static int GetLineHashCode(ZenroRo.WellaVan.Designer.IniLine @this, Microsoft.FSharp.Core.Unit unitVar)
		{
			int hash = 0;
			switch (@this.Tag)
			{
				case 0:
				{
					ZenroRo.WellaVan.Designer.IniLine.Number number = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					// Seeding with the tag number (0 here) makes, for example, a Comment and a
					// Whitespace line with the same text hash differently.
					hash = 0;
					hash = -1640531527 + (number.item2 + ((hash << 6) + (hash >> 2)));
					string key = number.item1;
					// A null key adds 0 instead of calling GetHashCode. string.GetHashCode is not
					// promised to be stable across processes, so these hashes should not be
					// stored.
					hash = -1640531527 + ((key != null) ? key.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
					return hash;
				}
				case 1:
				{
					ZenroRo.WellaVan.Designer.IniLine.Flag flagLine = (ZenroRo.WellaVan.Designer.IniLine.Flag)@this;
					hash = 1;
					hash = -1640531527 + ((flagLine.item2 ? 1 : 0) + ((hash << 6) + (hash >> 2)));
					string key = flagLine.item1;
					hash = -1640531527 + ((key != null) ? key.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
					return hash;
				}
				case 2:
				{
					ZenroRo.WellaVan.Designer.IniLine.Data data = (ZenroRo.WellaVan.Designer.IniLine.Data)@this;
					hash = 2;
					string value = data.item2;
					hash = -1640531527 + ((value != null) ? value.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
					string key = data.item1;
					hash = -1640531527 + ((key != null) ? key.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
					return hash;
				}
				case 3:
				{
					ZenroRo.WellaVan.Designer.IniLine.Comment comment = (ZenroRo.WellaVan.Designer.IniLine.Comment)@this;
					// Worked example: a Comment with null text starts at 3, and 3 << 6 = 192 and 3
					// >> 2 = 0, so the hash is -1640531527 + 0 + 192 = -1640531335.
					hash = 3;
					string text = comment.item;
					hash = -1640531527 + ((text != null) ? text.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
					return hash;
				}
				case 4:
				{
					ZenroRo.WellaVan.Designer.IniLine.Whitespace whitespace = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)@this;
					hash = 4;
					string text = whitespace.item;
					hash = -1640531527 + ((text != null) ? text.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
					return hash;
				}
			}
			// Reached only for a tag outside 0..4, which is hashed as a Number, matching the
			// default branches of the comparers.
			ZenroRo.WellaVan.Designer.IniLine.Number fallback = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
			hash = 0;
			hash = -1640531527 + (fallback.item2 + ((hash << 6) + (hash >> 2)));
			string fallbackKey = fallback.item1;
			hash = -1640531527 + ((fallbackKey != null) ? fallbackKey.GetHashCode() : 0) + ((hash << 6) + (hash >> 2));
			return hash;
		}

		/// <summary>
		/// Structural equality for two lines of the same case: the key and value must both match
		/// exactly. As in CompareLines, a that of another case fails at the cast, so callers must
		/// check the tags first.
		/// </summary>
		internal static bool LinesEqual(ZenroRo.WellaVan.Designer.IniLine @this, ZenroRo.WellaVan.Designer.IniLine that, Microsoft.FSharp.Core.Unit unitVar)
		{
			bool result;
			switch (@this.Tag)
			{
				case 0:
				{
					ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)that;
					// The static string.Equals is ordinal and treats two null keys as equal and
					// one null key as unequal.
					bool sameKey = string.Equals(left.item1, right.item1);
					if (sameKey)
					{
						result = (left.item2 == right.item2);
					}
					else
					{
						result = false;
					}
					break;
				}
				case 1:
				{
					ZenroRo.WellaVan.Designer.IniLine.Flag left = (ZenroRo.WellaVan.Designer.IniLine.Flag)@this;
					ZenroRo.WellaVan.Designer.IniLine.Flag right = (ZenroRo.WellaVan.Designer.IniLine.Flag)that;
					bool sameKey = string.Equals(left.item1, right.item1);
					if (sameKey)
					{
						result = (left.item2 == right.item2);
					}
					else
					{
						result = false;
					}
					break;
				}
				case 2:
				{
					ZenroRo.WellaVan.Designer.IniLine.Data left = (ZenroRo.WellaVan.Designer.IniLine.Data)@this;
					ZenroRo.WellaVan.Designer.IniLine.Data right = (ZenroRo.WellaVan.Designer.IniLine.Data)that;
					bool sameKey = string.Equals(left.item1, right.item1);
					if (sameKey)
					{
						result = string.Equals(left.item2, right.item2);
					}
					else
					{
						result = false;
					}
					break;
				}
				case 3:
				{
					ZenroRo.WellaVan.Designer.IniLine.Comment left = (ZenroRo.WellaVan.Designer.IniLine.Comment)@this;
					ZenroRo.WellaVan.Designer.IniLine.Comment right = (ZenroRo.WellaVan.Designer.IniLine.Comment)that;
					result = string.Equals(left.item, right.item);
					break;
				}
				case 4:
				{
					ZenroRo.WellaVan.Designer.IniLine.Whitespace left = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)@this;
					ZenroRo.WellaVan.Designer.IniLine.Whitespace right = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)that;
					result = string.Equals(left.item, right.item);
					break;
				}
				default:
				{
					ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
					ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)that;
					bool sameKey = string.Equals(left.item1, right.item1);
					if (sameKey)
					{
						result = (left.item2 == right.item2);
					}
					else
					{
						result = false;
					}
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// Recognises a Flag or Data line whose key gives exactly one capture for keyStart, and
		/// that capture must parse as an Int32. On success it returns that index with a copy of the
		/// line whose key is "", keeping only the value. Any other line, including every Number,
		/// Comment or Whitespace line, gives None.
		/// </summary>
		internal static Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>> TryParseIndexedLine(string keyStart, ZenroRo.WellaVan.Designer.IniLine line, Microsoft.FSharp.Core.Unit unitVar)
		{
			bool isFlag = line.Tag == 1;
			if (isFlag)
			{
				ZenroRo.WellaVan.Designer.IniLine.Flag flagLine = (ZenroRo.WellaVan.Designer.IniLine.Flag)line;
				Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<string>> groups = ZenroRo.WellaVan.Designer.FSharp.Regex2.Captures(keyStart, flagLine.item1);
				// A non-null option whose list has a non-null TailOrNull means the capture list
				// has at least one element. An empty F# list has a null tail.
				bool hasGroups = groups != null && groups.Value.TailOrNull != null;
				if (hasGroups)
				{
					Microsoft.FSharp.Collections.FSharpList<string> captures = groups.Value;
					Microsoft.FSharp.Core.FSharpOption<int> index = ZenroRo.WellaVan.Designer.FSharp.TryParser.Int32.Invoke(captures.HeadOrDefault);
					// captures.TailOrNull.TailOrNull being null means the list holds exactly one
					// element. Two or more captures are left to TryParseIndexedNamedLine.
					bool isSingle = index != null && captures.TailOrNull.TailOrNull == null;
					if (isSingle)
					{
						bool value = flagLine.item2;
						int indexValue = index.Value;
						// The key is cleared because the index now carries the key's identity. The
						// caller groups these pairs by the index.
						return Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>.Some(new Tuple<int, ZenroRo.WellaVan.Designer.IniLine>(indexValue, ZenroRo.WellaVan.Designer.IniLine.NewFlag("", value)));
					}
				}
			}
			// A Flag line that failed to match also ends here; the Data test fails for it, so it
			// falls through to None.
			bool isData = line.Tag == 2;
			if (isData)
			{
				ZenroRo.WellaVan.Designer.IniLine.Data dataLine = (ZenroRo.WellaVan.Designer.IniLine.Data)line;
				Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<string>> groups = ZenroRo.WellaVan.Designer.FSharp.Regex2.Captures(keyStart, dataLine.item1);
				bool hasGroups = groups != null && groups.Value.TailOrNull != null;
				if (hasGroups)
				{
					Microsoft.FSharp.Collections.FSharpList<string> captures = groups.Value;
					Microsoft.FSharp.Core.FSharpOption<int> index = ZenroRo.WellaVan.Designer.FSharp.TryParser.Int32.Invoke(captures.HeadOrDefault);
					bool isSingle = index != null && captures.TailOrNull.TailOrNull == null;
					if (isSingle)
					{
						string value = dataLine.item2;
						int indexValue = index.Value;
						return Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>.Some(new Tuple<int, ZenroRo.WellaVan.Designer.IniLine>(indexValue, ZenroRo.WellaVan.Designer.IniLine.NewData("", value)));
					}
				}
			}
			// null is how F# None is represented for FSharpOption.
			return null;
		}

		/// <summary>
		/// Like TryParseIndexedLine, but it needs exactly two captures: the first must parse as an
		/// Int32 index and the second becomes the new key. For example, captures ["2"; "Name"] with
		/// value "x" give (2, Data("Name", "x")).
		/// </summary>
		internal static Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>> TryParseIndexedNamedLine(string keyStart, ZenroRo.WellaVan.Designer.IniLine line, Microsoft.FSharp.Core.Unit unitVar)
		{
			bool isFlag = line.Tag == 1;
			if (isFlag)
			{
				ZenroRo.WellaVan.Designer.IniLine.Flag flagLine = (ZenroRo.WellaVan.Designer.IniLine.Flag)line;
				Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<string>> groups = ZenroRo.WellaVan.Designer.FSharp.Regex2.Captures(keyStart, flagLine.item1);
				bool hasGroups = groups != null && groups.Value.TailOrNull != null;
				if (hasGroups)
				{
					Microsoft.FSharp.Collections.FSharpList<string> captures = groups.Value;
					Microsoft.FSharp.Core.FSharpOption<int> index = ZenroRo.WellaVan.Designer.FSharp.TryParser.Int32.Invoke(captures.HeadOrDefault);
					// hasMore requires a parsed index and at least a second capture. A
					// single-capture key is rejected here.
					bool hasMore = index != null && captures.TailOrNull.TailOrNull != null;
					if (hasMore)
					{
						Microsoft.FSharp.Collections.FSharpList<string> rest = captures.TailOrNull;
						// rest is the list after the index, so a null tail-of-tail means exactly
						// two captures in total. A third capture makes the line unmatched.
						bool isPair = rest.TailOrNull.TailOrNull == null;
						if (isPair)
						{
							bool value = flagLine.item2;
							string name = rest.HeadOrDefault;
							int indexValue = index.Value;
							return Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>.Some(new Tuple<int, ZenroRo.WellaVan.Designer.IniLine>(indexValue, ZenroRo.WellaVan.Designer.IniLine.NewFlag(name, value)));
						}
					}
				}
			}
			bool isData = line.Tag == 2;
			if (isData)
			{
				ZenroRo.WellaVan.Designer.IniLine.Data dataLine = (ZenroRo.WellaVan.Designer.IniLine.Data)line;
				Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<string>> groups = ZenroRo.WellaVan.Designer.FSharp.Regex2.Captures(keyStart, dataLine.item1);
				bool hasGroups = groups != null && groups.Value.TailOrNull != null;
				if (hasGroups)
				{
					Microsoft.FSharp.Collections.FSharpList<string> captures = groups.Value;
					Microsoft.FSharp.Core.FSharpOption<int> index = ZenroRo.WellaVan.Designer.FSharp.TryParser.Int32.Invoke(captures.HeadOrDefault);
					bool hasMore = index != null && captures.TailOrNull.TailOrNull != null;
					if (hasMore)
					{
						Microsoft.FSharp.Collections.FSharpList<string> rest = captures.TailOrNull;
						bool isPair = rest.TailOrNull.TailOrNull == null;
						if (isPair)
						{
							string value = dataLine.item2;
							string name = rest.HeadOrDefault;
							int indexValue = index.Value;
							return Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>.Some(new Tuple<int, ZenroRo.WellaVan.Designer.IniLine>(indexValue, ZenroRo.WellaVan.Designer.IniLine.NewData(name, value)));
						}
					}
				}
			}
			return null;
		}

		/// <summary>
		/// Equality that tolerates different cases: it compares the raw _tag fields first and
		/// returns false when they differ, before any cast is made. Lines of the same case then
		/// compare by key and value, as in LinesEqual.
		/// </summary>
		internal static bool TagAndValueEquals(ZenroRo.WellaVan.Designer.IniLine @this, ZenroRo.WellaVan.Designer.IniLine obj, Microsoft.FSharp.Core.Unit unitVar)
		{
			int tag = @this._tag;
			int otherTag = obj._tag;
			bool sameTag = tag == otherTag;
			if (sameTag)
			{
				switch (@this.Tag)
				{
					case 0:
					{
						ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
						ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)obj;
						bool sameKey = string.Equals(left.item1, right.item1);
						if (sameKey)
						{
							return left.item2 == right.item2;
						}
						return false;
					}
					case 1:
					{
						ZenroRo.WellaVan.Designer.IniLine.Flag left = (ZenroRo.WellaVan.Designer.IniLine.Flag)@this;
						ZenroRo.WellaVan.Designer.IniLine.Flag right = (ZenroRo.WellaVan.Designer.IniLine.Flag)obj;
						bool sameKey = string.Equals(left.item1, right.item1);
						if (sameKey)
						{
							return left.item2 == right.item2;
						}
						return false;
					}
					case 2:
					{
						ZenroRo.WellaVan.Designer.IniLine.Data left = (ZenroRo.WellaVan.Designer.IniLine.Data)@this;
						ZenroRo.WellaVan.Designer.IniLine.Data right = (ZenroRo.WellaVan.Designer.IniLine.Data)obj;
						bool sameKey = string.Equals(left.item1, right.item1);
						if (sameKey)
						{
							return string.Equals(left.item2, right.item2);
						}
						return false;
					}
					case 3:
					{
						ZenroRo.WellaVan.Designer.IniLine.Comment left = (ZenroRo.WellaVan.Designer.IniLine.Comment)@this;
						ZenroRo.WellaVan.Designer.IniLine.Comment right = (ZenroRo.WellaVan.Designer.IniLine.Comment)obj;
						return string.Equals(left.item, right.item);
					}
					case 4:
					{
						ZenroRo.WellaVan.Designer.IniLine.Whitespace left = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)@this;
						ZenroRo.WellaVan.Designer.IniLine.Whitespace right = (ZenroRo.WellaVan.Designer.IniLine.Whitespace)obj;
						return string.Equals(left.item, right.item);
					}
					default:
					{
						ZenroRo.WellaVan.Designer.IniLine.Number left = (ZenroRo.WellaVan.Designer.IniLine.Number)@this;
						ZenroRo.WellaVan.Designer.IniLine.Number right = (ZenroRo.WellaVan.Designer.IniLine.Number)obj;
						bool sameKey = string.Equals(left.item1, right.item1);
						if (sameKey)
						{
							return left.item2 == right.item2;
						}
						return false;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// A two-argument closure taking (index, item) that builds a Data line whose key is prefix
		/// followed by the index in decimal, and whose value is item.ToString().
		/// </summary>
		[Serializable]
		internal class IndexedDataFactory<C> : Microsoft.FSharp.Core.OptimizedClosures.FSharpFunc<int, C, ZenroRo.WellaVan.Designer.IniLine>
		{
			public string prefix;

			internal IndexedDataFactory(string prefix)
			{
				this.prefix = prefix;
			}

			public override ZenroRo.WellaVan.Designer.IniLine Invoke(int index, C item)
			{
				// For example, prefix "Item" and index 3 give the key "Item3". index.ToString()
				// uses the current culture's integer formatting.
				string text = this.prefix + index.ToString();
				return ZenroRo.WellaVan.Designer.IniLine.NewData(text, item.ToString());
			}
		}

		/// <summary>
		/// Picks the index out of an (index, line) pair, for sorting or grouping the parsed pairs
		/// by index.
		/// </summary>
		[Serializable]
		internal class IndexedLineKeySelector : Microsoft.FSharp.Core.FSharpFunc<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>, int>
		{
			internal IndexedLineKeySelector()
			{
			}

			public override int Invoke(Tuple<int, ZenroRo.WellaVan.Designer.IniLine> tuple)
			{
				return tuple.Item1;
			}
		}

		/// <summary>
		/// Extends TryParseIndexedLine to Number lines. A Number whose key gives exactly one
		/// integer capture becomes (index, Number("", value)). Every other line is handed to
		/// TryParseIndexedLine.
		/// </summary>
		[Serializable]
		internal class NumberKeyMatcher : Microsoft.FSharp.Core.FSharpFunc<ZenroRo.WellaVan.Designer.IniLine, Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>>
		{
			public string keyStart;

			internal NumberKeyMatcher(string keyStart)
			{
				this.keyStart = keyStart;
			}

			public override Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>> Invoke(ZenroRo.WellaVan.Designer.IniLine line)
			{
				bool isNumber = line.Tag == 0;
				if (isNumber)
				{
					ZenroRo.WellaVan.Designer.IniLine.Number number = (ZenroRo.WellaVan.Designer.IniLine.Number)line;
					Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<string>> groups = ZenroRo.WellaVan.Designer.FSharp.Regex2.Captures(this.keyStart, number.item1);
					bool hasGroups = groups != null && groups.Value.TailOrNull != null;
					if (hasGroups)
					{
						Microsoft.FSharp.Collections.FSharpList<string> captures = groups.Value;
						Microsoft.FSharp.Core.FSharpOption<int> index = ZenroRo.WellaVan.Designer.FSharp.TryParser.Int32.Invoke(captures.HeadOrDefault);
						bool isSingle = index != null && captures.TailOrNull.TailOrNull == null;
						if (isSingle)
						{
							int value = number.item2;
							int indexValue = index.Value;
							return Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>.Some(new Tuple<int, ZenroRo.WellaVan.Designer.IniLine>(indexValue, ZenroRo.WellaVan.Designer.IniLine.NewNumber("", value)));
						}
					}
				}
				// A Number line that did not match also arrives here, and TryParseIndexedLine
				// returns None for it because it only accepts Flag and Data.
				return IniLineHelpers.TryParseIndexedLine(this.keyStart, line, null);
			}
		}

		/// <summary>
		/// Returns its list argument itself, without copying. It serves as a pass-through function
		/// where a list transform is required.
		/// </summary>
		[Serializable]
		internal class LineListIdentity : Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>>
		{
			internal LineListIdentity()
			{
			}

			public override Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine> Invoke(Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine> x)
			{
				return x;
			}
		}

		/// <summary>
		/// Prepends curPrefix to the key of Number, Flag and Data lines, keeping the value. For
		/// example, prefix "Slot2-" turns the key "Name" into "Slot2-Name".
		/// </summary>
		[Serializable]
		internal class PrefixLineMapper : Microsoft.FSharp.Core.FSharpFunc<ZenroRo.WellaVan.Designer.IniLine, ZenroRo.WellaVan.Designer.IniLine>
		{
			public string curPrefix;

			internal PrefixLineMapper(string curPrefix)
			{
				this.curPrefix = curPrefix;
			}

			public override ZenroRo.WellaVan.Designer.IniLine Invoke(ZenroRo.WellaVan.Designer.IniLine l)
			{
				switch (l.Tag)
				{
					case 0:
					{
						ZenroRo.WellaVan.Designer.IniLine.Number number = (ZenroRo.WellaVan.Designer.IniLine.Number)l;
						int value = number.item2;
						string key = number.item1;
						return ZenroRo.WellaVan.Designer.IniLine.NewNumber(this.curPrefix + key, value);
					}
					case 1:
					{
						ZenroRo.WellaVan.Designer.IniLine.Flag flagLine = (ZenroRo.WellaVan.Designer.IniLine.Flag)l;
						bool value = flagLine.item2;
						string key = flagLine.item1;
						return ZenroRo.WellaVan.Designer.IniLine.NewFlag(this.curPrefix + key, value);
					}
					case 2:
					{
						ZenroRo.WellaVan.Designer.IniLine.Data data = (ZenroRo.WellaVan.Designer.IniLine.Data)l;
						string value = data.item2;
						string key = data.item1;
						return ZenroRo.WellaVan.Designer.IniLine.NewData(this.curPrefix + key, value);
					}
				}
				// Comment and Whitespace lines have no key, so they are returned unchanged.
				return l;
			}
		}

		/// <summary>
		/// For the item at an index, gets its lines from the lines function and prefixes every key
		/// with prefix, the index and a dash. This mirrors the two-capture form that
		/// NumberKeyParser and TryParseIndexedNamedLine read back.
		/// </summary>
		[Serializable]
		internal class PrefixedListMapper<B> : Microsoft.FSharp.Core.OptimizedClosures.FSharpFunc<int, B, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>>
		{
			public string prefix;

			public Microsoft.FSharp.Core.FSharpFunc<B, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> lines;

			internal PrefixedListMapper(string prefix, Microsoft.FSharp.Core.FSharpFunc<B, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> lines)
			{
				this.prefix = prefix;
				this.lines = lines;
			}

			public override Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine> Invoke(int index, B item)
			{
				// For example, prefix "Slot" and index 2 give "Slot2-", so the item's key "Name"
				// is written as "Slot2-Name".
				string curPrefix = this.prefix + index.ToString() + "-";
				return Microsoft.FSharp.Collections.ListModule.Map<ZenroRo.WellaVan.Designer.IniLine, ZenroRo.WellaVan.Designer.IniLine>(new IniLineHelpers.PrefixLineMapper(curPrefix), this.lines.Invoke(item));
			}
		}

		/// <summary>
		/// Wraps an item parser so that it receives its lines in the opposite order. Lists built by
		/// LineMapAppender hold the newest line first, and reversing them restores the order in
		/// which the lines were folded in.
		/// </summary>
		[Serializable]
		internal class ReversedListParser<A> : Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Core.FSharpOption<A>>
		{
			public Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Core.FSharpOption<A>> parseItem;

			internal ReversedListParser(Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Core.FSharpOption<A>> parseItem)
			{
				this.parseItem = parseItem;
			}

			public override Microsoft.FSharp.Core.FSharpOption<A> Invoke(Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine> x)
			{
				// ListModule.Reverse builds a new list, so the map's stored list is left
				// untouched.
				return this.parseItem.Invoke(Microsoft.FSharp.Collections.ListModule.Reverse<ZenroRo.WellaVan.Designer.IniLine>(x));
			}
		}

		/// <summary>
		/// Lifts a parser over an optional list. None stays None, and Some list becomes whatever
		/// binder returns for that list, which can itself be None.
		/// </summary>
		[Serializable]
		internal class OptionBinder<A> : Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>>, Microsoft.FSharp.Core.FSharpOption<A>>
		{
			[DebuggerBrowsable(DebuggerBrowsableState.Never)]
			public Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Core.FSharpOption<A>> binder;

			internal OptionBinder(Microsoft.FSharp.Core.FSharpFunc<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Core.FSharpOption<A>> binder)
			{
				this.binder = binder;
			}

			public override Microsoft.FSharp.Core.FSharpOption<A> Invoke(Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> option)
			{
				return Microsoft.FSharp.Core.OptionModule.Bind<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>, A>(this.binder, option);
			}
		}

		/// <summary>
		/// Picks the index out of an (index, lines) pair, the shape found in the grouped map's
		/// entries.
		/// </summary>
		[Serializable]
		internal class IndexedLinesKeySelector : Microsoft.FSharp.Core.FSharpFunc<Tuple<int, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>>, int>
		{
			internal IndexedLinesKeySelector()
			{
			}

			public override int Invoke(Tuple<int, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> tuple)
			{
				return tuple.Item1;
			}
		}

		/// <summary>
		/// Extends TryParseIndexedNamedLine to Number lines. A Number whose key gives an integer
		/// capture followed by exactly one more capture becomes (index, Number(name, value)). Every
		/// other line is passed on.
		/// </summary>
		[Serializable]
		internal class NumberKeyParser : Microsoft.FSharp.Core.FSharpFunc<ZenroRo.WellaVan.Designer.IniLine, Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>>
		{
			public string keyStart;

			internal NumberKeyParser(string keyStart)
			{
				this.keyStart = keyStart;
			}

			public override Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>> Invoke(ZenroRo.WellaVan.Designer.IniLine line)
			{
				bool isNumber = line.Tag == 0;
				if (isNumber)
				{
					ZenroRo.WellaVan.Designer.IniLine.Number number = (ZenroRo.WellaVan.Designer.IniLine.Number)line;
					Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<string>> groups = ZenroRo.WellaVan.Designer.FSharp.Regex2.Captures(this.keyStart, number.item1);
					bool hasGroups = groups != null && groups.Value.TailOrNull != null;
					if (hasGroups)
					{
						Microsoft.FSharp.Collections.FSharpList<string> captures = groups.Value;
						Microsoft.FSharp.Core.FSharpOption<int> index = ZenroRo.WellaVan.Designer.FSharp.TryParser.Int32.Invoke(captures.HeadOrDefault);
						bool hasMore = index != null && captures.TailOrNull.TailOrNull != null;
						if (hasMore)
						{
							Microsoft.FSharp.Collections.FSharpList<string> rest = captures.TailOrNull;
							bool isPair = rest.TailOrNull.TailOrNull == null;
							if (isPair)
							{
								int value = number.item2;
								string name = rest.HeadOrDefault;
								int indexValue = index.Value;
								return Microsoft.FSharp.Core.FSharpOption<Tuple<int, ZenroRo.WellaVan.Designer.IniLine>>.Some(new Tuple<int, ZenroRo.WellaVan.Designer.IniLine>(indexValue, ZenroRo.WellaVan.Designer.IniLine.NewNumber(name, value)));
							}
						}
					}
				}
				// A Number line that fails the two-capture test reaches TryParseIndexedNamedLine,
				// which gives None for it because it only handles Flag and Data.
				return IniLineHelpers.TryParseIndexedNamedLine(this.keyStart, line, null);
			}
		}

		/// <summary>
		/// A fold step that adds one (index, line) pair to an immutable map from index to lines,
		/// returning a new map.
		/// </summary>
		[Serializable]
		internal class LineMapAppender : Microsoft.FSharp.Core.OptimizedClosures.FSharpFunc<Microsoft.FSharp.Collections.FSharpMap<int, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>>, Tuple<int, ZenroRo.WellaVan.Designer.IniLine>, Microsoft.FSharp.Collections.FSharpMap<int, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>>>
		{
			internal LineMapAppender()
			{
			}

			public override Microsoft.FSharp.Collections.FSharpMap<int, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> Invoke(Microsoft.FSharp.Collections.FSharpMap<int, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> m, Tuple<int, ZenroRo.WellaVan.Designer.IniLine> tupledArg)
			{
				// TryFind gives None (null) for an index not seen yet, which starts a one-element
				// list.
				Microsoft.FSharp.Core.FSharpOption<Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>> existing = m.TryFind(tupledArg.Item1);
				Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine> lines;
				if (existing == null)
				{
					lines = Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>.Cons(tupledArg.Item2, Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>.Empty);
				}
				else
				{
					// The new line is consed onto the front, so each list ends up newest first.
					// For example, folding (1,a), (1,b), (2,c) gives {1: [b; a], 2: [c]}.
					lines = Microsoft.FSharp.Collections.FSharpList<ZenroRo.WellaVan.Designer.IniLine>.Cons(tupledArg.Item2, existing.Value);
				}
				// Map.Add replaces any earlier entry for the same index and returns a new map; m
				// itself is not changed.
				return m.Add(tupledArg.Item1, lines);
			}
		}
	}
}
