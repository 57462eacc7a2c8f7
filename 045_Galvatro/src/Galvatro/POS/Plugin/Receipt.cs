/*
 * Builds a printable receipt as a list of formatted parameter-block strings, one for each printed
 * line. The Add methods wrap or pad text against LineWidth and store the results in InternalLines.
 * Reading Lines, enumerating the receipt or calling ToString produces a fresh list. That list
 * starts with a header block carrying PluginName, ReceiptType and AlwaysPrint and ends with a
 * trailer block that sets ReceiptCompleted. Set LineWidth before adding lines, because each Add
 * call wraps and pads using the width in force at that moment.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Galvatro.POS.Plugin
{
    // ----------------------------------------
    // Receipt object, which is a collection of lines
    // where each line represents something a printer can print
    // ----------------------------------------
    public class Receipt : IEnumerable<string>
    {
        /// <summary>
        /// Selects the padding used in AddJustifiedLine; Left has no case there, so left-justified
        /// text is added with no padding.
        /// </summary>
        public enum Justification
        {
            Left,
            Center,
            Right
        }

        /// <summary>
        /// AddSeparatorLine draws SingleLine with '-' and DoubleLine with '='.
        /// </summary>
        public enum SeparatorLineChar
        {
            SingleLine,
            DoubleLine
        }

        /// <summary>
        /// Used when a constructor receives a width of zero or is given no width.
        /// </summary>
        public const int kDefaultLineWidth = 42;
        /// <summary>
        /// AddLine treats this token, like Environment.NewLine, as a forced line break inside the
        /// text.
        /// </summary>
        public const string kLPOSNewLineToken = "^";

        /// <summary>
        /// The most characters a stored line may hold; wrapping, centering and right alignment are
        /// all worked out against it.
        /// </summary>
        public int LineWidth { get; set; }
        public string PluginName { get; set; }
        public POSPlugin.ParameterBlock.ReceiptType RecType { get; set; }

        public bool AlwaysPrint { get; set; }

        /// <summary>
        /// Holds only the body lines; the header and trailer blocks are added each time Lines is
        /// read.
        /// </summary>
        private List<string> InternalLines { get; set; }

        /// <summary>
        /// Rebuilt on every get, so the returned list is a new one and adding to it does not change
        /// the receipt.
        /// </summary>
        public List<string> Lines
        {
            get
            {
                List<string> receipt = new List<string>();

                // ReceiptType is sent as the enum's integer value, written as text.
                POSPlugin.ParameterBlock paramBlock = new POSPlugin.ParameterBlock
                {
                    ["PluginName"] = PluginName,
                    ["ReceiptType"] = Convert.ToString((int) RecType)
                };

                paramBlock.AddParameter("AlwaysPrint", AlwaysPrint);

                string newstr = paramBlock.FormatParametersToString();

                receipt.Add(newstr);
                receipt.AddRange(InternalLines);

                POSPlugin.ParameterBlock paramBlockEnd = new POSPlugin.ParameterBlock();

                paramBlockEnd.AddParameter("ReceiptCompleted", true);

                newstr = paramBlockEnd.FormatParametersToString();

                receipt.Add(newstr);

                return receipt;
            }
        }


        /// <summary>
        /// Creates a receipt whose plugin name is empty.
        /// </summary>
        public Receipt(POSPlugin.ParameterBlock.ReceiptType inReceiptType, int inReceiptWidth = kDefaultLineWidth)
            : this("", inReceiptType, inReceiptWidth)
        {

        }

        public Receipt(string inPluginName, POSPlugin.ParameterBlock.ReceiptType inReceiptType,
                       int inReceiptWidth = kDefaultLineWidth)
        {
            LineWidth = inReceiptWidth;
            // Only zero is replaced by the default; any other value is kept as given.
            if (LineWidth == 0)
                LineWidth = kDefaultLineWidth;

            InternalLines = new List<string>();
            PluginName = inPluginName;
            RecType = inReceiptType;
        }


        /// <summary>
        /// Copies the source's body lines, which are already formatted, so they keep the source's
        /// wrapping even when inReceiptWidth differs; AlwaysPrint is not copied, and the width
        /// comes from the argument rather than from the source.
        /// </summary>
        public Receipt(Receipt inDuplicata, int inReceiptWidth = kDefaultLineWidth)
            : this(inDuplicata.PluginName, inDuplicata.RecType, inReceiptWidth)
        {
            foreach (string str in inDuplicata.InternalLines)
            {
                InternalLines.Add(str);
            }
        }


        // ----------------------------------------
        // Convenient method to add a string after formatting it
        // to a parameter of a parameter block
        // ----------------------------------------
        public void AddEmptyLine()
        {
            // The empty Line parameter still creates a stored entry, so the printer receives a
            // blank line.
            POSPlugin.ParameterBlock blockLine = new POSPlugin.ParameterBlock();
            blockLine["Line"] = string.Empty;
            InternalLines.Add(blockLine.FormatParametersToString());
        }

        // ----------------------------------------
        // Convenient method to add a string after formatting it
        // to a parameter of a parameter block
        // ----------------------------------------
        public void AddLine(string inLine)
        {
            AddLine(inLine, POSPlugin.ParameterBlock.PrintLineOptions.Normal);
        }

        // ----------------------------------------
        // Convenient method to add a string after formatting it
        // to a parameter of a parameter block
        // ----------------------------------------
        public void AddLine(string inLine, POSPlugin.ParameterBlock.PrintLineOptions inPrintLineOptions)
        {
            // Splits on both the token and the platform newline; for example "Total^Tax" becomes
            // "Total" and "Tax", and "A^^B" yields an empty middle piece that is stored as a blank
            // line.
            List<string> linesArray = inLine.Split(new string[] { kLPOSNewLineToken, Environment.NewLine }, StringSplitOptions.None).ToList();

            foreach (string str in linesArray)
            {
                POSPlugin.ParameterBlock blockLine = new POSPlugin.ParameterBlock();
                

                // The options parameter is written only when it differs from Normal, so normal
                // lines carry only the Line parameter.
                if ((inPrintLineOptions != POSPlugin.ParameterBlock.PrintLineOptions.Normal))
                    blockLine["PrintLineOptions"] = Convert.ToString((int) inPrintLineOptions);

                if (str.Length <= LineWidth)
                {
                    blockLine["Line"] = str;
                    InternalLines.Add(blockLine.FormatParametersToString());
                }
                else
                {
                    // The same block is reused for every wrapped piece: Line is overwritten, but
                    // any PrintLineOptions value stays, so every piece gets the same options.
                    List<string> adjustedLines = GetLinesAdjustedToLength(str);
                    foreach (string strAdjusted in adjustedLines)
                    {
                        blockLine["Line"] = strAdjusted;
                        InternalLines.Add(blockLine.FormatParametersToString());
                    }
                }
            }
        }



        // ----------------------------------------
        // Convenient method to add a justified string after formatting it
        // to a parameter of a parameter block
        // ----------------------------------------
        public void AddJustifiedLine(string inCaption, string inData,
                                     Receipt.Justification inJustification)
        {
            AddJustifiedLine(inCaption, inData, inJustification, POSPlugin.ParameterBlock.PrintLineOptions.Normal);
        }

        public void AddJustifiedLine(string inCaption, string inData,
                                     Receipt.Justification inJustification,
                                     POSPlugin.ParameterBlock.PrintLineOptions inPrintLineOptions)
        {
            // Only the caption's length is checked; data of any length is wrapped below.
            if (inCaption.Length > LineWidth)
                throw new ArgumentOutOfRangeException("Caption cannot be longer than receipt width");

            string completeString = inData;

            // A null or empty caption leaves the data unchanged, so no leading space is added.
            if (!string.IsNullOrEmpty(inCaption))
                completeString = inCaption + " " + completeString;

            List<string> linesArray = GetLinesAdjustedToLength(completeString);

            foreach (string str in linesArray)
            {
                string strLine = str;

                switch (inJustification)
                {
                    case Justification.Center:

                        // With LineWidth 42 and "HELLO", center is 21 and half the length is 2, so
                        // 19 spaces go in front; with DoubleWidth or DoubleWidthAndHeight the
                        // count is halved to 9.
                        int center = LineWidth / 2;
                        int temp = strLine.Length / 2;
                        int spaceLength = center - temp;

                        if ((inPrintLineOptions == POSPlugin.ParameterBlock.PrintLineOptions.DoubleWidth) ||
                            (inPrintLineOptions == POSPlugin.ParameterBlock.PrintLineOptions.DoubleWidthAndHeight))
                        {
                            spaceLength /= 2;
                        }

                        // A result of 0 or 1 leaves the line unpadded; only counts of 2 or more
                        // add spaces.
                        if (spaceLength < 1)
                        {
                            spaceLength = 1;
                        }
                        else if (spaceLength > 1)
                        {
                            strLine = "".PadLeft(spaceLength) + strLine;
                        }


                        break;

                    case Justification.Right:

                        string first = string.Empty;
                        // if we are going to right justify
                        // and not the first line, 
                        // do not add inCaption to it.

                        if (linesArray.IndexOf(str) == 0)
                        {
                            // On the first line, the leading inCaption.Length characters are the
                            // caption; they are held in first so that only the remainder is
                            // right-aligned.
                            first = strLine.Substring(0, inCaption.Length);
                            strLine = strLine.Remove(0, inCaption.Length);
                        }

                        // Right-aligns the remainder in the width left after the caption. With
                        // width 42, caption "Total" and data "12.50", the remainder " 12.50" is
                        // padded to 37 characters, making 42 in all; with no caption the whole
                        // line is right-aligned to 42.
                        strLine = ((first) + string.Format("{0," + Convert.ToString(LineWidth - first.Length) + "}", strLine));

                        break;
                }

                // Wrapping can return an empty piece when the only space in a window is its first
                // character, and such pieces are dropped here; kept lines pass through AddLine,
                // which splits them again on the newline token.
                if (strLine != string.Empty)
                {
                    AddLine(strLine, inPrintLineOptions);
                }

            }

        }


        public void AddJustifiedLine(string inData,
                                     Receipt.Justification inJustification)
        {
            AddJustifiedLine(inData, inJustification, POSPlugin.ParameterBlock.PrintLineOptions.Normal);
        }

        public void AddJustifiedLine(string inData,
                                     Receipt.Justification inJustification,
                                     POSPlugin.ParameterBlock.PrintLineOptions inPrintLineOptions)
        {
            // With an empty caption, the Right case keeps nothing on the left and aligns the whole
            // line.
            AddJustifiedLine("", inData, inJustification, inPrintLineOptions);
        }

        public void AddSeparatorLine(SeparatorLineChar inSeparatorLineChar)
        {
            char c = '-';

            if (inSeparatorLineChar == SeparatorLineChar.DoubleLine)
                c = '=';

            // The line is exactly LineWidth characters long, so AddLine stores it as a single
            // line.
            string sepLine = new string(c, LineWidth);
            AddLine(sepLine);
        }

        public void Add2ColumnLine(string inColumn1, string inColumn2)
        {
            // Pads the second column on the left so both columns together fill LineWidth; for
            // example "Tax" and "1.00" at width 42 give 3 + 39 characters. PadLeft throws
            // ArgumentOutOfRangeException when column one is longer than LineWidth.
            string str = (inColumn1 + inColumn2.PadLeft(LineWidth - inColumn1.Length));

            // Unlike AddLine, this stores the text directly with no splitting or wrapping, so an
            // over-long pair stays as one line.
            POSPlugin.ParameterBlock blockLine = new POSPlugin.ParameterBlock();
            blockLine["Line"] = str;
            InternalLines.Add(blockLine.FormatParametersToString());
        }

        public override string ToString()
        {
            String outString = String.Empty;

            // Enumerates through Lines, so the result includes the header and trailer blocks,
            // joined with no separator.
            foreach (string str in this)
            {
                outString += str;
            }

            return outString;
        }

        // ----------------------------------------
        // Returns List of string, each equal to or smaller than numCharCountPerLine parameter
        // Use to make sure each string fits in receipt width set in RCS for printer plugin.
        // ----------------------------------------
        public List<string> GetLinesAdjustedToLength(string inLine)
        {
            List<string> outList = new List<string>();

            // Null or empty input returns an empty list.
            while (!string.IsNullOrEmpty(inLine))
            {
                if (inLine.Length > LineWidth)
                {
                    string temp = inLine.Substring(0, LineWidth);

                    // Breaks at the last space within the first LineWidth characters and drops
                    // that space; with width 10, "hello big world" gives "hello big", then
                    // "world".
                    int lastSpace = temp.LastIndexOf(' ');

                    // When the window holds no space, the text is cut hard at LineWidth
                    // characters.
                    if (lastSpace == -1)
                    {
                        string strTemp = inLine.Substring(0, LineWidth);

                        outList.Add(strTemp);
                        inLine = inLine.Remove(0, LineWidth);
                    }
                    else
                    {
                        string strTemp = inLine.Substring(0, lastSpace);

                        outList.Add(strTemp);
                        inLine = inLine.Remove(0, lastSpace + 1);
                    }
                }
                else
                {
                    outList.Add(inLine);
                    inLine = string.Empty;
                }
            }

            return outList;
        }


        // ----------------------------------------
        // IEnumerable implementation
        // ----------------------------------------
        public IEnumerator<string> GetEnumerator()
        {
            // Each enumeration rebuilds Lines, so lines added afterwards do not affect an
            // enumeration already under way.
            return Lines.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();

        }

    }

}
