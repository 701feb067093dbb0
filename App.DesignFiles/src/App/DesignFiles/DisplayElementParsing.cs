/*
 * Builds a display element from an INI section through a chain of F# closures that each return an
 * option. ParseFont parses the font text, ReadEffects pops the "Effects" entry, ParseEffects
 * parses it, and BuildElement pops the "Text" lines and assembles the element. Each stage works on
 * the section returned by the previous pop, so the result carries the section with both entries
 * removed. OptionModule.Bind links the stages: a failed font or effects parse, or a missing
 * "Effects" entry, makes the whole chain return None.
 */
using System;
using System.Linq;
using Microsoft.FSharp.Core;
using Microsoft.FSharp.Collections;
using ZenroRo.WellaVan.Designer;
using ZenroRo.WellaVan.Designer.FSharp;
namespace App.DesignFiles
{
    internal static class DisplayElementParsing
    {
        [Serializable]
        internal class QuoteText : FSharpFunc<string, string>
        {
            internal QuoteText()
            {
            }
            /// <summary>
            /// Wraps the text in double quotes, so abc becomes "abc".
            /// </summary>
            public override string Invoke(string t)
            {
                return string.Concat("\"" + t, "\"");
            }
        }
        [Serializable]
        internal class LineIndex : FSharpFunc<Tuple<int, string>, int>
        {
            internal LineIndex()
            {
            }
            public override int Invoke(Tuple<int, string> tuple)
            {
                return tuple.Item1;
            }
        }
        [Serializable]
        internal class TrimQuotes : FSharpFunc<Tuple<int, string>, Tuple<int, string>>
        {
            internal TrimQuotes()
            {
            }
            /// <summary>
            /// Removes every leading and trailing double quote and keeps the line number, so (2,
            /// "\"Hi\"") becomes (2, "Hi"). Quotes inside the text stay.
            /// </summary>
            public override Tuple<int, string> Invoke(Tuple<int, string> tupledArg)
            {
                int index = tupledArg.Item1;
                string text = tupledArg.Item2;
                return new Tuple<int, string>(index, text.Trim(new char[]
		{
			'"'
		}));
            }
        }
        [Serializable]
        internal class LineText : FSharpFunc<Tuple<int, string>, string>
        {
            internal LineText()
            {
            }
            public override string Invoke(Tuple<int, string> tuple)
            {
                return tuple.Item2;
            }
        }
        [Serializable]
        internal class RemainingLineText : FSharpFunc<Tuple<int, string>, string>
        {
            internal RemainingLineText()
            {
            }
            public override string Invoke(Tuple<int, string> tuple)
            {
                return tuple.Item2;
            }
        }
        [Serializable]
        internal class BuildElement : FSharpFunc<FontEffects, FSharpOption<Tuple<DisplayElement, IniSection>>>
        {
            public Font font;
            public IniSection section;
            internal BuildElement(Font font, IniSection section)
            {
                this.font = font;
                this.section = section;
            }
            public override FSharpOption<Tuple<DisplayElement, IniSection>> Invoke(FontEffects effects)
            {
                // PopData returns the "Text" entries as (line number, text) pairs together with
                // the section minus those entries. That remaining section is the one the result
                // hands back.
                Tuple<FSharpList<Tuple<int, string>>, IniSection> tuple = this.section.PopData("Text");
                FSharpList<Tuple<int, string>> textLines = tuple.Item1;
                IniSection remaining = tuple.Item2;
                // Quotes are trimmed before the sort by line number, so the picture test below
                // sees bare text. For example, (1, "\"Hello\"") and (0, "\"~logo.png\"") become
                // [(0, "~logo.png"); (1, "Hello")].
                FSharpList<Tuple<int, string>> sortedLines = Microsoft.FSharp.Collections.ListModule.SortBy<Tuple<int, string>, int>(new LineIndex(), Microsoft.FSharp.Collections.ListModule.Map<Tuple<int, string>, Tuple<int, string>>(new TrimQuotes(), textLines));
                DisplayElement element = null;
                // On an F# list a null TailOrNull marks the empty list. This test therefore needs
                // at least one line and a first sorted line numbered zero, because only line zero
                // can name a picture.
                if (sortedLines.TailOrNull != null && sortedLines.HeadOrDefault.Item1 == 0)
                {
                    FSharpOption<FSharpList<string>> pictureMatch = Regex2.Captures("^~(.+)$", sortedLines.HeadOrDefault.Item2);
                    // A picture is used only when the capture list holds exactly one value. That
                    // value becomes the image name, and line zero is left out of the text lines.
                    if (pictureMatch != null && pictureMatch.Value.TailOrNull != null && pictureMatch.Value.TailOrNull.TailOrNull == null)
                    {
                        FSharpList<Tuple<int, string>> linesAfterPicture = sortedLines.TailOrNull;
                        string filename = pictureMatch.Value.HeadOrDefault;
                        element = new DisplayElement(this.font, effects, Image.NewImage(FSharpOption<string>.Some(filename)), Microsoft.FSharp.Collections.ListModule.Map<Tuple<int, string>, string>(new RemainingLineText(), linesAfterPicture));
                    }
                }
                // In every other case, including an empty list or no line zero, all lines are kept
                // as text and the image gets a null option.
                if (element == null)
                {
                    element = new DisplayElement(this.font, effects, Image.NewImage(null), Microsoft.FSharp.Collections.ListModule.Map<Tuple<int, string>, string>(new LineText(), sortedLines));
                }
                // BuildElement always returns Some, so within the chain only the two parses and
                // the Effects lookup can produce None.
                return FSharpOption<Tuple<DisplayElement, IniSection>>.Some(new Tuple<DisplayElement, IniSection>(element, remaining));
            }
        }
        [Serializable]
        internal class ParseEffects : FSharpFunc<string, FSharpOption<Tuple<DisplayElement, IniSection>>>
        {
            public Font font;
            public IniSection section;
            internal ParseEffects(Font font, IniSection section)
            {
                this.font = font;
                this.section = section;
            }
            public override FSharpOption<Tuple<DisplayElement, IniSection>> Invoke(string effectsText)
            {
                return Microsoft.FSharp.Core.OptionModule.Bind<FontEffects, Tuple<DisplayElement, IniSection>>(new BuildElement(this.font, this.section), FontEffects.TryParse(effectsText));
            }
        }
        [Serializable]
        internal class ReadEffects : FSharpFunc<Font, FSharpOption<Tuple<DisplayElement, IniSection>>>
        {
            public IniSection section;
            internal ReadEffects(IniSection section)
            {
                this.section = section;
            }
            public override FSharpOption<Tuple<DisplayElement, IniSection>> Invoke(Font font)
            {
                // A None value here stops the chain. Otherwise the section without "Effects" is
                // passed on, and BuildElement pops "Text" from it.
                Tuple<FSharpOption<string>, IniSection> tuple = this.section.TryPopData("Effects");
                IniSection remaining = tuple.Item2;
                return Microsoft.FSharp.Core.OptionModule.Bind<string, Tuple<DisplayElement, IniSection>>(new ParseEffects(font, remaining), tuple.Item1);
            }
        }
        [Serializable]
        internal class ParseFont : FSharpFunc<string, FSharpOption<Tuple<DisplayElement, IniSection>>>
        {
            public IniSection section;
            internal ParseFont(IniSection section)
            {
                this.section = section;
            }
            public override FSharpOption<Tuple<DisplayElement, IniSection>> Invoke(string fontText)
            {
                // The chain starts here: a font text that fails to parse gives None before any
                // entry is popped.
                return Microsoft.FSharp.Core.OptionModule.Bind<Font, Tuple<DisplayElement, IniSection>>(new ReadEffects(this.section), Font.TryParse(fontText));
            }
        }
    }
}
