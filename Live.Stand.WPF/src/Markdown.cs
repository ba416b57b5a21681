/*
 * Reads the text line by line, testing each line in turn for blank, heading, list item and plain
 * text. Two locals carry state between lines: the open paragraph, which a following plain line
 * extends, and the open list, which a following item joins. AddInlines then splits the text of
 * each block into runs.
 */
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Documents;

namespace Live.Stand.WPF
{
    /// <summary>
    /// Turns Markdown text into a FlowDocument: "#" to "######" headings, "-", "*" or "+" list
    /// items, paragraphs (blocks between blank lines; their lines run together) and **bold** and
    /// *italic* spans inside them.
    /// </summary>
    public class Markdown
    {
        /// <summary>
        /// Trailing hashes are dropped, so "## Title ##" gives level 2 and "Title"; "#tag" has no
        /// whitespace after the hash and stays plain text.
        /// </summary>
        private static readonly Regex Heading = new Regex(@"^(#{1,6})\s+(.*?)\s*#*\s*$");
        private static readonly Regex ListItem = new Regex(@"^\s*[-*+]\s+(.*)$");
        /// <summary>
        /// The bold alternative is tried first, so "**x**" becomes bold rather than italic; a lone
        /// unclosed star stays as text.
        /// </summary>
        private static readonly Regex Emphasis = new Regex(@"\*\*(.+?)\*\*|\*(.+?)\*");

        public FlowDocument Transform(string text)
        {
            var document = new FlowDocument();
            Paragraph paragraph = null;
            List list = null;

            // Only "\r\n" is turned into "\n"; a lone "\r" stays inside the line.
            foreach (var line in text.Replace("\r\n", "\n").Split('\n'))
            {
                var heading = Heading.Match(line);
                var listItem = ListItem.Match(line);

                if (line.Trim().Length == 0)
                {
                    // A blank line ends the current paragraph and list.
                    paragraph = null;
                    list = null;
                }
                else if (heading.Success)
                {
                    // Level 1 gives size 22, level 6 gives size 12.
                    var block = new Paragraph { FontWeight = FontWeights.Bold, FontSize = 24 - 2 * heading.Groups[1].Length };
                    AddInlines(block.Inlines, heading.Groups[2].Value);
                    document.Blocks.Add(block);
                    paragraph = null;
                    list = null;
                }
                else if (listItem.Success)
                {
                    if (list == null)
                    {
                        list = new List();
                        document.Blocks.Add(list);
                    }

                    // The item's paragraph becomes the open paragraph, so a following plain line
                    // continues this item instead of starting a new paragraph.
                    paragraph = new Paragraph();
                    AddInlines(paragraph.Inlines, listItem.Groups[1].Value);
                    list.ListItems.Add(new ListItem(paragraph));
                }
                else if (paragraph == null)
                {
                    paragraph = new Paragraph();
                    AddInlines(paragraph.Inlines, line.Trim());
                    document.Blocks.Add(paragraph);
                    // A plain paragraph closes the list, so a later item begins a new List.
                    list = null;
                }
                else
                {
                    // A following line of the same paragraph (or list item) continues it.
                    paragraph.Inlines.Add(new Run(" "));
                    AddInlines(paragraph.Inlines, line.Trim());
                }
            }

            return document;
        }

        private static void AddInlines(InlineCollection inlines, string text)
        {
            var position = 0;
            foreach (Match match in Emphasis.Matches(text))
            {
                // A match at the very start adds an empty Run here.
                inlines.Add(new Run(text.Substring(position, match.Index - position)));
                inlines.Add(match.Groups[1].Success
                    ? (Inline)new Bold(new Run(match.Groups[1].Value))
                    : new Italic(new Run(match.Groups[2].Value)));
                position = match.Index + match.Length;
            }

            // Adds the text after the last match; text without markers becomes a single Run.
            inlines.Add(new Run(text.Substring(position)));
        }
    }
}
