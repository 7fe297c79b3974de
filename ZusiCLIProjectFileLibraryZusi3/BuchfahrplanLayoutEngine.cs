/*
 * Lays out and renders tab-separated timetable text into bitmaps or EMF metafiles, and splits such
 * text into pages. The last tab cell of a line may hold a style string made of comma tags and
 * border characters. CalcSize measures every column on a scratch bitmap and returns the image size
 * plus per-column widths. CreateBitmap and CreateMetafile pass both to Draw, which merges sawtooth
 * and tunnel flags over all rows and then paints backgrounds and borders, sawteeth, tunnels and
 * finally text. Measuring and drawing read the same instance settings, so they must not change
 * between a CalcSize call and the Draw that uses its widths.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using Text = System.Drawing.Text;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    /// <summary>
    /// One instance holds the rendering settings. Each constructor chain ends in the int
    /// constructor, which derives every setting from one DPI value; callers may then override them
    /// through the properties before measuring.
    /// </summary>
    public class BuchfahrplanLayoutEngine
    {
        private Font fontData;
        private int widthSpacing;
        private int heightSpacing;
        /// <summary>
        /// Pen width for thin rules and '|' borders, and also the unit for sawtooth spacing and
        /// dash lengths; it is 1 at 96 DPI and 0 below 96 because of integer division.
        /// </summary>
        private int smallLines;
        /// <summary>
        /// Pen width for heavy rules: '!' borders and the big-above and big-below tags.
        /// </summary>
        private int largeLines;
        /// <summary>
        /// Chooses whether an invers cell is blackened over its whole width and row height or only
        /// behind its text.
        /// </summary>
        private bool inverseOverFullWidth;
        /// <summary>
        /// Makes DrawSagz draw four teeth per row at half height instead of two.
        /// </summary>
        private bool doppelteSaegezaehne;
        /// <summary>
        /// When set, CalcSize and Draw pad the text before each 〉 separator, and
        /// MeasureStringLength drops one character from any measured string that contains 〉.
        /// </summary>
        private bool klammerSpacingWorkaround;
        private Text.TextRenderingHint textRenderingHint;



        /// <summary>
        /// Screen-independent default: 96 DPI, so every spacing and line width gets its base value.
        /// </summary>
        public BuchfahrplanLayoutEngine()
            : this(false, 96)
        { }

        /// <summary>
        /// With autoDpi the screen's Graphics (handle zero) supplies the DPI and the dpi argument
        /// is ignored.
        /// </summary>
        public BuchfahrplanLayoutEngine(bool autoDpi, int dpi)
            : this(autoDpi ? Graphics.FromHwnd(IntPtr.Zero) : null, dpi)
        { }


        /// <summary>
        /// Uses the larger of the device's horizontal and vertical DPI so that neither axis ends up
        /// smaller than its base size.
        /// </summary>
        public BuchfahrplanLayoutEngine(Graphics autoDpiGraphicsOrNull, int dpi)
            : this(autoDpiGraphicsOrNull == null ? dpi : (int)Math.Max(autoDpiGraphicsOrNull.DpiX, autoDpiGraphicsOrNull.DpiY))
        {  }


        /// <summary>
        /// All sizes scale linearly from 96 DPI with integer division. At 192 DPI: font size 16,
        /// WidthSpacing 4, HeightSpacing 6, SmallLines 2, LargeLines 4. At 120 DPI: font 10,
        /// WidthSpacing 2, HeightSpacing 3, SmallLines 1, LargeLines 2.
        /// </summary>
        public BuchfahrplanLayoutEngine(int dpi)
        {
            FontData = new Font("sans-serif", 8 * dpi / 96);
            KlammerSpacingWorkaround = true;
            // Above 144 DPI the condensed font is used when it is installed, at size 10 per 96
            // DPI. The 〉 padding is then switched off, so every text path below measures and draws
            // without it.
            if(dpi > 144)
                foreach(var l in FontFamily.Families)
                    if(l.Name == "Bahnschrift Condensed")
                    {
                        FontData = new Font("Bahnschrift Condensed", 10 * dpi / 96);
                        KlammerSpacingWorkaround = false;
                        break;
                    }
            WidthSpacing = (2 * dpi) / 96;
            HeightSpacing = (3 * dpi) / 96;
            // Single-bit text makes CreateBitmap reduce its result to an indexed pixel format.
            TextRenderingHint = Text.TextRenderingHint.SingleBitPerPixelGridFit;
            SmallLines = dpi / 96;
            LargeLines = (2 * dpi) / 96;
            InverseOverFullWidth = false;
            DoppelteSaegezaehne = false;
        }

        public Font FontData { get { return fontData; } set { fontData = value; } }

        public int WidthSpacing { get { return widthSpacing; } set { widthSpacing = value; } }

        public int HeightSpacing { get { return heightSpacing; } set { heightSpacing = value; } }

        public int SmallLines { get { return smallLines; } set { smallLines = value; } }

        public int LargeLines { get { return largeLines; } set { largeLines = value; } }

        public bool InverseOverFullWidth { get { return inverseOverFullWidth; } set { inverseOverFullWidth = value; } }

        public bool DoppelteSaegezaehne { get { return doppelteSaegezaehne; } set { doppelteSaegezaehne = value; } }

        public bool KlammerSpacingWorkaround { get { return klammerSpacingWorkaround; } set { klammerSpacingWorkaround = value; } }

        public Text.TextRenderingHint TextRenderingHint { get { return textRenderingHint; } set { textRenderingHint = value; } }






        /// <summary>
        /// Returns the pixel size of the whole table and, in tableSize, the width of each column.
        /// Column widths include half of each border width plus room for sawteeth and tunnels;
        /// DrawText subtracts those extras back out when it aligns text. Three passes over the
        /// lines run in this order: count the columns, take each column's widest single cell, then
        /// widen the columns covered by cells tagged advanced-width-calculation-.
        /// </summary>
        public Size CalcSize(string content, bool noStyle, out int[] tableSize)
        {
            // Draw runs the same padding, so measured and drawn text stay the same. Each piece
            // except the last gets a trailing space when it ends in a digit or in the character
            // with code 165. Example: "12〉3" becomes "12 〉3", while "ab〉3" stays unchanged.
            if (KlammerSpacingWorkaround)
            {
                //Workaround:
                // --Dirty fix on Zusi 3-Generation Bfpl generated Pfeil-Namen.
                var lmt = content.Split(new string[] { "〉" }, StringSplitOptions.None);
                for (int n = 0; n < lmt.Length - 1; n++)

                    if (string.IsNullOrEmpty(lmt[n])) { }
                    else if (char.IsNumber(lmt[n], lmt[n].Length - 1)) lmt[n] += " ";
                    else if (lmt[n][lmt[n].Length - 1] == 165) lmt[n] += " ";

                content = string.Join("〉", lmt);
                // -Ende-
            }

            // The 10×10 bitmap only supplies a Graphics for measuring. It gets the same rendering
            // hint as drawing because the hint changes glyph widths.
            using (Bitmap debugMap = new Bitmap(10, 10))
            using (var gr = Graphics.FromImage(debugMap))
            {
                gr.TextRenderingHint = TextRenderingHint;
                // Lines are split on Environment.NewLine only, so on Windows a bare "\n" does not
                // start a new row.
                var lines = new List<string>(content.Split(new string[] { Environment.NewLine }, StringSplitOptions.None));


                // The height starts with one top margin and grows by font height plus
                // HeightSpacing for each visible row. Example: font height 13, spacing 3, two
                // visible rows gives 3 + 16 + 16 = 35.
                int height = HeightSpacing;

                var tableLines = new List<int>();

                int[] saegezaehne = null;
                bool[] tunnel = null;

                // colms is the largest cell count over all rows, without the style cell when
                // styles are on. A row carrying no-width-calculation anywhere in its tab cells or
                // style segments does not count. With styles on, a line with a single cell counts
                // as 0 columns.
                int colms = 0;
                foreach (var li in lines)
                {
                    var ln = li;
                    if (new List<string>(ln.Split(new string[] { "\t", ",", "|", "!", "." }, StringSplitOptions.None)).Contains("no-width-calculation"))
                        continue;
                    colms = Math.Max(colms, ln.Split(new string[] { "\t" }, StringSplitOptions.None).Length - (noStyle ? 0 : 1));
                }


                // Widest row text with its cells joined by spaces. It ensures rows that do not fit
                // the column grid, such as spanning headers, still widen the image.
                int maxStringWidth = 0;
                foreach (string li in lines)
                {
                    var ln = li;
                    var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                    // With styles on and more than one cell, the last cell is the style string.
                    // Otherwise the style is empty and every cell is content.
                    string sty;
                    if (noStyle || spl.Count <= 1) sty = "";
                    else
                    {
                        sty = spl[spl.Count - 1];
                        spl.RemoveAt(spl.Count - 1);
                    }


                    // Keeps the per-column maximum sawtooth count across all rows. Every row's
                    // array has at least colms entries, more where its style has more cells, so
                    // the element-wise max runs over the shorter of the two.
                    var saeg = ExtractSaegezahnCountStyle(sty, colms);
                    if (saegezaehne == null) saegezaehne = saeg;
                    else
                        for (int n = 0; n < Math.Min(saegezaehne.Length, saeg.Length); n++)
                            saegezaehne[n] = Math.Max(saegezaehne[n], saeg[n]);

                    // A column gets tunnel width when any row starts or ends a tunnel in it. The
                    // first row's start array is reused as the accumulator.
                    bool[] tst, ten;
                    ExtractTunnelStyle(sty, colms, out tst, out ten);
                    if (tunnel == null)
                    {
                        tunnel = tst;
                        for (int n = 0; n < tunnel.Length; n++)
                            if (ten[n]) tunnel[n] = true;
                    }
                    else
                        for (int n = 0; n < Math.Min(tunnel.Length, tst.Length); n++)
                        {
                            if (tst[n]) tunnel[n] = true;
                            if (ten[n]) tunnel[n] = true;
                        }


                    // Splitting on the border characters leaves the line-level tags in col[0] and
                    // one tag group per column after it. Split always returns at least one
                    // element, so col[0] exists even for an empty style.
                    var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                    var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                    col.RemoveAt(0);

                    // Invisible rows add neither height nor whole-row width. If they have the full
                    // column count, they still widen columns in the loop below.
                    if (!los.Contains("invisible")) height += FontData.Height + HeightSpacing;
                    if (!los.Contains("invisible")) maxStringWidth = Math.Max(maxStringWidth, MeasureStringLength(gr, string.Join(" ", spl.ToArray()), los) + WidthSpacing);

                    // Only rows with exactly colms cells set single-column widths. Shorter or
                    // longer rows affect only maxStringWidth and the span pass.
                    if (spl.Count != colms) continue;
                    // One border slot per column edge: slot n is the left edge of column n and
                    // slot n+1 its right edge.
                    Char[] grid = ExtractBorderStyles(sty, spl.Count + 1);

                    for (int n = 0; n < spl.Count; n++)
                    {
                        if (tableLines.Count <= n) tableLines.Add(0);

                        var l = spl[n];
                        string cstyle = n < col.Count ? col[n] : "";
                        // Each cell's tag list is its own tags followed by the line's tags, so
                        // line-level tags apply to every cell.
                        var xl = new List<string>(cstyle.Split(new string[] { "," }, StringSplitOptions.None));
                        xl.AddRange(los);

                        if (xl.Contains("no-width-calculation")) continue;

                        // The @-markup is removed before measuring so that marker characters do
                        // not take up width.
                        if (!noStyle)  l = StreamlineContent(l);
                        var w = MeasureStringLength(gr, l, xl);
                        // Half of the two edge widths is added, rounded up. Example: '|' on the
                        // left (1) and '!' on the right (2) add (3 + 1) / 2 = 2.
                        int border = GetBothBoarders(n, grid);
                        w += (border + 1) / 2;

                        tableLines[n] = Math.Max(tableLines[n], w);
                    }
                }

                // Second pass for cells tagged advanced-width-calculation-A-B. Such a cell spans
                // columns n+1-A through n+B-1. Any width it needs beyond those columns' current
                // sum is spread over them. This pass runs over every row, whatever its cell count
                // or visibility.
                foreach (var li in lines)
                {
                    var ln = li;
                    var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                    string sty;
                    if (noStyle || spl.Count <= 1) sty = "";
                    else
                    {
                        sty = spl[spl.Count - 1];
                        spl.RemoveAt(spl.Count - 1);
                    }


                    var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                    var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                    col.RemoveAt(0);


                    Char[] grid = ExtractBorderStyles(sty, spl.Count + 1);
                    for (int n = 0; n < spl.Count; n++)
                    {
                        if (tableLines.Count <= n) tableLines.Add(0);

                        var l = spl[n];
                        string cstyle = n < col.Count ? col[n] : "";
                        var xl = new List<string>(cstyle.Split(new string[] { "," }, StringSplitOptions.None));

                        xl.AddRange(los);


                        bool forceSize = false;
                        string[] forceSizeStr = null;
                        // Only the first advanced-width-calculation- tag of a cell is used.
                        foreach (var x in xl)
                            if (x.StartsWith("advanced-width-calculation-"))
                            {
                                forceSize = true;
                                forceSizeStr = x.Split(new string[] { "-" }, StringSplitOptions.None);

                                break;
                            }

                        if (!forceSize) continue;


                        if (!noStyle) l = StreamlineContent(l);
                        var lLen = MeasureStringLength(gr, l, xl);

                        // Splitting on '-' gives advanced, width, calculation, A, B, so A is at
                        // index 3 and B at index 4. Example: "advanced-width-calculation-1-2" on
                        // cell n spans columns n and n+1. A non-numeric part makes int.Parse
                        // throw.
                        int ithTab = int.Parse(forceSizeStr[3]);
                        int continueTabs = int.Parse(forceSizeStr[4]);
                        // The borders counted are the outer left edge of the first spanned column
                        // and the outer right edge of the last one.
                        int border = GetOneBoarder(n + 1 - ithTab, grid) + GetOneBoarder(n + 1 - 1 + continueTabs, grid);
                        lLen += (border + 1) / 2;

                        int alreadyIn = 0;
                        for (int i = n + 1 - ithTab; i < n + 1 - 1 + continueTabs; i++)
                            alreadyIn += tableLines[i];

                        var calcOfferedIn = lLen - alreadyIn;
                        if (calcOfferedIn <= 0) continue;

                        // The shortfall is divided over the A+B-1 spanned columns, rounded up, so
                        // the sum always covers the cell. Example: 7 missing pixels over 2 columns
                        // adds 4 to each.
                        var distr = (calcOfferedIn + (ithTab + continueTabs - 2)) / (ithTab + continueTabs - 1);

                        for (int i = n + 1 - ithTab; i < n + 1 - 1 + continueTabs; i++)
                            tableLines[i] += distr;
                    }
                }


                // Sawtooth and tunnel room is added after the span pass, so spanning cells are
                // fitted against text widths only.
                if (saegezaehne != null)
                {
                    for (int n = 0; n < Math.Min(saegezaehne.Length, tableLines.Count); n++)
                        if (saegezaehne[n] > 0)
                            tableLines[n] += GetWidthForSaegezahnzahl(saegezaehne[n]);
                }
                if (tunnel != null)
                {
                    for (int n = 0; n < Math.Min(tunnel.Length, tableLines.Count); n++)
                        tableLines[n] += GetWidthForTunnel(tunnel[n]);
                }

                tableSize = tableLines.ToArray();

                // Total width is every column plus its WidthSpacing, plus one extra WidthSpacing,
                // or the widest whole row if that is larger. Example: columns 40 and 60 with
                // spacing 2 give 42 + 62 + 2 = 106.
                int width2 = 0;
                foreach (var l in tableLines) width2 += l + WidthSpacing;
                width2 += WidthSpacing;

                width2 = Math.Max(maxStringWidth + WidthSpacing, width2);
                return new Size(width2, height);
            }
        }

        /// <summary>
        /// Maps a border character to its line width: '|' is thin, '!' is heavy, and '.' or
        /// anything else is 0.
        /// </summary>
        private int GetOneBoarder(int columnId, char[] gridLng)
        {
            if (gridLng[columnId] == '|') return SmallLines;
            else if (gridLng[columnId] == '!') return LargeLines;
            else return 0;
        }

        private int GetBothBoarders(int columnId, char[] gridLng)
        {
            return GetOneBoarder(columnId, gridLng) + GetOneBoarder(columnId + 1, gridLng);
        }


        /// <summary>
        /// Room for nbr teeth: 3 thin-line units per tooth, a quarter row height for the tooth
        /// depth, and a 2-unit margin. Example: 2 teeth, SmallLines 1, font height 13, spacing 3
        /// gives 6 + 4 + 2 = 12.
        /// </summary>
        private int GetWidthForSaegezahnzahl(int nbr)
        {
            if (nbr == 0) return 0;
            else return nbr * SmallLines * 3 /*tip width*/ + ((FontData.Height + HeightSpacing) / 4) /*top spacing*/ + SmallLines * 2 /*left and right spacing*/;
        }

        /// <summary>
        /// This value is also the arc radius in DrawTunnel. Example: font height 13 gives (12 / 4)
        /// / 2 + 1 = 2.
        /// </summary>
        private int GetWidthForTunnel(bool has)
        {
            if (!has) return 0;
            else return ((FontData.Height - 1) / 4 /*innerSpace*/ / 2 /*roundInner*/) + 1; /*lineWidth*/
        }



        public Bitmap CreateBitmap(string content, bool noStyle)
        {
            int[] tableSize;
            var imgSize = CalcSize(content, noStyle, out tableSize);
            return CreateBitmap(content, noStyle, imgSize, tableSize);
        }


        /// <summary>
        /// Records the drawing as an EMF into a memory stream, using the screen's device context as
        /// reference. Frame and clip are set to the pixel size from CalcSize. The returned struct
        /// holds both the Metafile and the raw recorded bytes.
        /// </summary>
        public MetafileToSave CreateMetafile(string content, bool noStyle, Size imageSize, int[] tableSize)
        {
            using (var s = new MemoryStream())
            {
                using (Graphics gr = Graphics.FromHwnd(IntPtr.Zero))
                {
                    var hdc = gr.GetHdc();
                    Metafile metafile = new Metafile(s, hdc, new RectangleF(0, 0, imageSize.Width, imageSize.Height), MetafileFrameUnit.Pixel, EmfType.EmfOnly);
                    var header = metafile.GetMetafileHeader();

                    using (Graphics grf = Graphics.FromImage(metafile))
                    {
                        grf.PageUnit = GraphicsUnit.Pixel;
                        grf.SetClip(new Rectangle(0, 0, imageSize.Width, imageSize.Height));
                        // The stream is read only after grf is disposed at the end of this block,
                        // because disposing grf ends the recording.
                        Draw(content, noStyle, tableSize, imageSize.Width, grf);
                    }
                    // Pairs with GetHdc above. The screen DC is needed only while the metafile is
                    // being created.
                    gr.ReleaseHdc();

                    return new MetafileToSave()
                    {
                        Meta = metafile,
                        WmfData = s.ToArray()
                    };
                }
            }
        }

        public MetafileToSave CreateMetafile(string content, bool noStyle)
        {
            int[] tableSize;
            var imgSize = CalcSize(content, noStyle, out tableSize);
            return CreateMetafile(content, noStyle, imgSize, tableSize);
        }

        /// <summary>
        /// Pairs a recorded Metafile with its stream bytes. Save writes those bytes unchanged; they
        /// were recorded as EmfOnly.
        /// </summary>
        public struct MetafileToSave
        {
            private Metafile meta;
            public Metafile Meta { get { return meta; } set { meta = value; } }
            private byte[] wmfData;
            public byte[] WmfData { get { return wmfData; } set { wmfData = value; } }

            public void Save(string path)
            {
                File.WriteAllBytes(path, WmfData);
            }
        }


        /// <summary>
        /// Draws on a 32-bit ARGB bitmap cleared to white, so cells without a background show white
        /// rather than transparent.
        /// </summary>
        public Bitmap CreateBitmap(string content, bool noStyle, Size imageSize, int[] tableSize)
        {
            var map = new Bitmap(imageSize.Width, imageSize.Height, PixelFormat.Format32bppArgb);
            bool fourBitPalette = true;
            using (var gr = Graphics.FromImage(map))
            {
                gr.Clear(Color.White);
                Draw(content, noStyle, tableSize, imageSize.Width, gr);
            }


            // For single-bit text the finished image is cloned into an indexed format.
            // fourBitPalette is true, so the clone is 4-bit. The using block disposes the 32-bit
            // original once the clone exists.
            if (TextRenderingHint == Text.TextRenderingHint.SingleBitPerPixelGridFit || TextRenderingHint == Text.TextRenderingHint.SingleBitPerPixel)
                using (var full = map) map = full.Clone(new Rectangle(new Point(0, 0), imageSize), fourBitPalette ? PixelFormat.Format4bppIndexed : PixelFormat.Format1bppIndexed);
            return map;
        }



        /// <summary>
        /// Paints the light-gray cell backgrounds, the full-width horizontal rules and the vertical
        /// column borders. The first loop collects border and colour flags for visible rows only,
        /// so list index k matches the k-th drawn row.
        /// </summary>
        private void DrawGrid(List<string> lines, bool noStyle, int[] tableSize, Graphics gr, int tableTotalWidth)
        {
            int height = HeightSpacing;

            var gridF = new List<char[]>();
            var colrF = new List<bool[]>();
            foreach (var li in lines)
            {
                var ln = li;
                var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty;
                if (noStyle || spl.Count <= 1) sty = "";
                else
                {
                    sty = spl[spl.Count - 1];
                    spl.RemoveAt(spl.Count - 1);
                }


                var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                col.RemoveAt(0);

                if (los.Contains("invisible")) continue;

                gridF.Add(ExtractBorderStyles(sty, tableSize.Length + 1));
                colrF.Add(ExtractBackcolorStyles(sty, tableSize.Length + 1));
                height += FontData.Height + HeightSpacing;
            }


            // Backgrounds are merged per column into vertical runs of rows with the same flag; the
            // run is [startI, countI). Example: flags F,T,T,F. At row 1 a run starts at 1; row 2
            // extends countI to 3; at row 3 rows 1 to 2 are filled as one rectangle.
            int ascWidth = WidthSpacing / 2; //Offset
            for (int i = 0; i < tableSize.Length; i++)
            {
                int startI = 0, countI = 0;
                var hasB = false;
                for (int n = 0; n < gridF.Count; n++)
                {
                    var b = colrF[n][i];

                    if (hasB == b) countI++;
                    else
                    {
                        if (hasB) gr.FillRectangle(new SolidBrush(Color.LightGray), ascWidth, startI * (FontData.Height + HeightSpacing) + HeightSpacing / 2, tableSize[i] + WidthSpacing, (countI - startI) * (FontData.Height + HeightSpacing));
                        startI = n; countI = n + 1; hasB = b;
                    }
                }
                // Closes a colored run that reaches the last row.
                if (hasB) gr.FillRectangle(new SolidBrush(Color.LightGray), ascWidth, startI * (FontData.Height + HeightSpacing) + HeightSpacing / 2, tableSize[i] + WidthSpacing, (countI - startI) * (FontData.Height + HeightSpacing));

                ascWidth += tableSize[i] + WidthSpacing;
            }


            // Horizontal rules follow line-level tags. "above" lines sit in the middle of the gap
            // over the row, "below" lines in the gap under it, and both span the whole table
            // width.
            height = HeightSpacing;
            foreach (var li in lines)
            {
                var ln = li;
                var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty;
                if (noStyle || spl.Count <= 1) sty = "";
                else
                {
                    sty = spl[spl.Count - 1];
                    spl.RemoveAt(spl.Count - 1);
                }


                var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                col.RemoveAt(0);

                if (los.Contains("invisible")) continue;


                // my is the y in the middle of the gap below the row's text. DrawSagz, DrawTunnel
                // and DrawText use the same formula.
                var my = height + HeightSpacing / 2 + FontData.Height;
                if (los.Contains("big-above")) gr.DrawLine(new Pen(Color.Black, LargeLines), WidthSpacing / 2, height - HeightSpacing + HeightSpacing / 2, tableTotalWidth + WidthSpacing / 2, height - HeightSpacing + HeightSpacing / 2);
                if (los.Contains("small-above")) gr.DrawLine(new Pen(Color.Black, SmallLines), WidthSpacing / 2, height - HeightSpacing + HeightSpacing / 2, tableTotalWidth + WidthSpacing / 2, height - HeightSpacing + HeightSpacing / 2);
                if (los.Contains("big-below")) gr.DrawLine(new Pen(Color.Black, LargeLines), WidthSpacing / 2, my, tableTotalWidth + WidthSpacing / 2, my);
                if (los.Contains("small-below")) gr.DrawLine(new Pen(Color.Black, SmallLines), WidthSpacing / 2, my, tableTotalWidth + WidthSpacing / 2, my);

                height += FontData.Height + HeightSpacing;
            }


            // Vertical borders use the same run merging over tableSize.Length + 1 edges. The
            // initial '.' means that leading rows without a border draw nothing.
            int widthV = WidthSpacing / 2; //Offset
            for (int i = 0; i < tableSize.Length + 1; i++)
            {
                int startI = 0, countI = 0;
                Char hasC = '.';

                for (int n = 0; n < gridF.Count; n++)
                {
                    var c = gridF[n][i];

                    if (hasC == c) countI++;
                    else
                    {
                        if (hasC == '|') gr.DrawLine(new Pen(Color.Black, SmallLines), widthV, startI * (FontData.Height + HeightSpacing) + HeightSpacing / 2, widthV, countI * (FontData.Height + HeightSpacing) + HeightSpacing / 2);
                        else if (hasC == '!') gr.DrawLine(new Pen(Color.Black, LargeLines), widthV, startI * (FontData.Height + HeightSpacing) + HeightSpacing / 2, widthV, countI * (FontData.Height + HeightSpacing) + HeightSpacing / 2);
                        startI = n; countI = n + 1; hasC = c;
                    }
                }
                if (hasC == '|') gr.DrawLine(new Pen(Color.Black, SmallLines), widthV, startI * (FontData.Height + HeightSpacing) + HeightSpacing / 2, widthV, countI * (FontData.Height + HeightSpacing) + HeightSpacing / 2);
                else if (hasC == '!') gr.DrawLine(new Pen(Color.Black, LargeLines), widthV, startI * (FontData.Height + HeightSpacing) + HeightSpacing / 2, widthV, countI * (FontData.Height + HeightSpacing) + HeightSpacing / 2);

                // The last edge sits at the table's right side, so x advances only between
                // columns.
                if (i < tableSize.Length)
                    widthV += tableSize[i] + WidthSpacing;

            }
        }

        /// <summary>
        /// Draws the zigzag marks at the right end of each column. Each row uses its own saege
        /// count, while CalcSize reserved room for the largest count in that column.
        /// </summary>
        private void DrawSagz(List<string> lines, bool noStyle, int[] tableSize, Graphics gr, int paperTotalWidth, int[] saegezaehne)
        {
            int height = HeightSpacing;
            foreach (var li in lines)
            {
                var ln = li;
                var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty;
                if (noStyle || spl.Count <= 1) sty = "";
                else
                {
                    sty = spl[spl.Count - 1];
                    spl.RemoveAt(spl.Count - 1);
                }
                var saeg = ExtractSaegezahnCountStyle(sty, tableSize.Length);


                var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                col.RemoveAt(0);

                if (los.Contains("invisible")) continue;

                int my = height + HeightSpacing / 2 + FontData.Height;



                int widthS = WidthSpacing / 2;
                for (int i = 0; i < tableSize.Length; i++)
                {
                    int count = saeg[i];
                    string cstyle = i < col.Count ? col[i] : "";

                    // widthS is advanced first, so it is the column's right edge when the teeth
                    // are placed.
                    widthS += tableSize[i] + WidthSpacing;
                    for (int n = 0; n < count; n++)
                    {
                        // Teeth are stacked leftwards from a 2-unit margin, 3 units apart.
                        // nHalfHeight, a quarter row height rounded, is how far each tooth reaches
                        // left. Example: right edge 100, SmallLines 1: teeth at x 98 and 95.
                        var nLeft = widthS - SmallLines * 2 - (n * SmallLines * 3);
                        var nHalfHeight = (int)Math.Round((FontData.Height + HeightSpacing) / 4d);
                        using (Pen p = new Pen(Color.Black, SmallLines) { StartCap = LineCap.Round, EndCap = LineCap.Round })

                        if (DoppelteSaegezaehne)
                            for (int x = 0; x < 4; x++)
                            {
                                gr.DrawLine(p, nLeft - nHalfHeight, height + (FontData.Height + HeightSpacing) * (x * 2) / 8, nLeft, height + (FontData.Height + HeightSpacing) * (x * 2 + 1) / 8);
                                gr.DrawLine(p, nLeft, height + (FontData.Height + HeightSpacing) * (x * 2 + 1) / 8, nLeft - nHalfHeight, height + (FontData.Height + HeightSpacing) * (x * 2 + 2) / 8);
                            }
                        else
                            for (int x = 0; x < 2; x++)
                            {
                                gr.DrawLine(p, nLeft, height + (FontData.Height + HeightSpacing) * (x * 2) / 4, nLeft - nHalfHeight, height + (FontData.Height + HeightSpacing) * (x * 2 + 1) / 4);
                                gr.DrawLine(p, nLeft - nHalfHeight, height + (FontData.Height + HeightSpacing) * (x * 2 + 1) / 4, nLeft, height + (FontData.Height + HeightSpacing) * (x * 2 + 2) / 4);
                            }
                    }
                }

                height += FontData.Height + HeightSpacing;
            }
        }


        /// <summary>
        /// Draws tunnel marks left of any sawteeth. A start (t[) puts an arc under the row's top
        /// edge. An end (]t) puts an arc over the row's bottom gap and a vertical line from the
        /// remembered y down to it.
        /// </summary>
        private void DrawTunnel(List<string> lines, bool noStyle, int[] tableSize, Graphics gr, int paperTotalWidth, int[] saegezaehne)
        {
            // lastYs holds, per column, the y where the open tunnel's line begins. It starts at 0,
            // so an end with no earlier start or heavy rule draws from the top of the image.
            int[] lastYs = new int[tableSize.Length];
            int height = HeightSpacing;
            foreach (var li in lines)
            {
                var ln = li;
                var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty;
                if (noStyle || spl.Count <= 1) sty = "";
                else
                {
                    sty = spl[spl.Count - 1];
                    spl.RemoveAt(spl.Count - 1);
                }

                bool[] tst, ten;
                ExtractTunnelStyle(sty, tableSize.Length, out tst, out ten);


                var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                col.RemoveAt(0);

                if (los.Contains("invisible")) continue;

                int my = height + HeightSpacing / 2 + FontData.Height;
                // Heavy rules reset every column's start y to the rule's row edge.
                if (los.Contains("big-above"))
                {
                    for (int n = 0; n < lastYs.Length; n++)
                        lastYs[n] = height;
                }
                if (los.Contains("big-below"))
                {
                    for (int n = 0; n < lastYs.Length; n++)
                        lastYs[n] = my;
                }


                int widthS = WidthSpacing / 2;

                for (int i = 0; i < tableSize.Length; i++)
                {
                    // Uses the merged per-column counts so that the tunnel clears the widest tooth
                    // block in that column.
                    int count = saegezaehne[i];
                    string cstyle = i < col.Count ? col[i] : "";

                    widthS += tableSize[i] + WidthSpacing;

                    // Example: right edge 100, SmallLines 1, 2 teeth: nLeft = 100 - 2 - 6 = 92,
                    // nRight = 92 - 2 - 2 = 88. Without teeth, nRight = 98.
                    var nLeft = widthS - SmallLines * 2 - (count * SmallLines * 3);
                    var nHalfHeight = (int)Math.Round((FontData.Height + HeightSpacing) / 4d);
                    var nRight = widthS;
                    int w = GetWidthForTunnel(true);
                    if (count > 0) nRight = nLeft - SmallLines * 2;
                    nRight -= SmallLines * 2;
                    if (tst[i])
                    {
                        // The arc is the lower half of a circle of radius w whose centre lies on
                        // the row's top edge, at nRight - w. The vertical line is later drawn at
                        // that same x.
                        var r = new Rectangle(new Point(nRight - 2 * w, height - w), new Size(2 * w, 2 * w));
                        gr.DrawArc(new Pen(Color.Black), r, 0, 180);
                        lastYs[i] = r.Bottom;
                    }
                    if (ten[i])
                    {
                        var r = new Rectangle(new Point(nRight - 2 * w, my - w), new Size(2 * w, 2 * w));
                        gr.DrawArc(new Pen(Color.Black), r, 180, 180);
                        gr.DrawLine(new Pen(Color.Black), nRight - w, lastYs[i], nRight - w, r.Top);
                    }

                }

                height += FontData.Height + HeightSpacing;
            }
        }

        private void DrawText(List<string> lines, bool noStyle, int[] tableSize, Graphics gr, int paperTotalWidth, int[] saegezaehne, bool[] tunnel)
        {
            int height = HeightSpacing;
            foreach (var li in lines)
            {
                var ln = li;
                var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty;
                if (noStyle || spl.Count <= 1) sty = "";
                else
                {
                    sty = spl[spl.Count - 1];
                    spl.RemoveAt(spl.Count - 1);
                }


                var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                var los = new List<string>(col[0].Split(new string[] { "," }, StringSplitOptions.None));
                col.RemoveAt(0);

                if (los.Contains("invisible")) continue;

                int my = height + HeightSpacing / 2 + FontData.Height;




                // Sum of the measured cell texts, used only by header rows below to work out the
                // spare paper width.
                int tableTotalWidth = 0;
                for (int i = 0; i < spl.Count; i++)
                {
                    string cstyle = i < col.Count ? col[i] : "";
                    var xl = new List<string>(cstyle.Split(new string[] { "," }, StringSplitOptions.None));
                    xl.AddRange(los);

                    var l = spl[i];
                    tableTotalWidth += MeasureStringLength(gr, StreamlineContent(l), xl);
                }

                var gridLines = ExtractBorderStyles(sty, spl.Count + 1);

                int width = WidthSpacing / 2;
                for (int i = 0; i < spl.Count; i++)
                {
                    string l = spl[i];

                    // Extra width added to the column in CalcSize is removed here, so alignment
                    // uses only the text area.
                    var saegValue = GetWidthForSaegezahnzahl(saegezaehne[i]);
                    var tunnelValue = GetWidthForTunnel(tunnel[i]);

                    string cstyle = i < col.Count ? col[i] : "";
                    var xl = new List<string>(cstyle.Split(new string[] { "," }, StringSplitOptions.None));
                    xl.AddRange(los);

                    string origLine = l;
                    if (!noStyle) l = StreamlineContent(l);

                    int len = MeasureStringLength(gr, l, xl);
                    var fullLen = len;


                    // Text before the first "@r@" is drawn at the cell's left edge. The rest is
                    // joined without separators and right-aligned through an added "r" tag.
                    // Example: "Ab@r@12" draws "Ab" at the left and "12" at the right.
                    string rightStrBef = "";
                    if (!noStyle)
                    {
                        var rightSplit = origLine.Split(new string[] { "@r@" }, StringSplitOptions.None);
                        if (rightSplit.Length > 1)
                        {
                            rightStrBef = rightSplit[0];
                            rightSplit[0] = "";
                            l = string.Join("", rightSplit);
                            l = StreamlineContent(l);
                            len = MeasureStringLength(gr, l, xl);
                            xl.Add("r");
                        }
                    }


                    // The text is drawn at width - lift, so a negative lift moves it right.
                    // Example: column 50 without extras, borders 1 and 1 (half-sum 1), text 30:
                    // free space 19, so "c" gives lift -9 and "r" gives lift -19.
                    int lift = 0;
                    if (xl.Contains("c"))
                        lift = -(tableSize[i] - saegValue - tunnelValue - (GetBothBoarders(i, gridLines) + 1) / 2 - len) / 2;
                    if (xl.Contains("r"))
                        lift = -(tableSize[i] - saegValue - tunnelValue - (GetBothBoarders(i, gridLines) + 1) / 2 - len);

                    // Shifts every text right by half the left border.
                    lift -= GetOneBoarder(i, gridLines) / 2;


                    // Full-width inverse blackens the whole cell, gaps included. Otherwise only a
                    // band as wide as the text at the column's right end is blackened. The text is
                    // then drawn in white.
                    if (xl.Contains("invers") && InverseOverFullWidth)
                        gr.FillRectangle(new SolidBrush(Color.Black), width, height - HeightSpacing + HeightSpacing / 2, tableSize[i] + WidthSpacing, HeightSpacing + FontData.Height);
                    else if (xl.Contains("invers") && !InverseOverFullWidth)
                        gr.FillRectangle(new SolidBrush(Color.Black), width + tableSize[i] - len, height, len + WidthSpacing, FontData.Height);

                    var yfont = GetFontWithStyle(xl);


                    // Subtracting the range's start offset and adding half a spacing puts the
                    // first glyph's box, not the layout origin, at the computed x.
                    var morePos = MeasureStringStartupLength(gr, l, xl);
                    lift += morePos - WidthSpacing / 2;


                    if (!xl.Contains("invers"))
                        gr.DrawString(l, yfont, Brushes.Black, width - lift, height);
                    else
                        gr.DrawString(l, yfont, Brushes.White, width - lift, height);

                    if (!string.IsNullOrEmpty(rightStrBef))
                    {
                        if (!xl.Contains("invers"))
                            gr.DrawString(rightStrBef, yfont, Brushes.Black, width, height);
                        else
                            gr.DrawString(rightStrBef, yfont, Brushes.White, width, height);
                    }

                    // Decorations are measured from the original markup at the same origin as the
                    // drawn text, so the boxes land on their segments.
                    if (!noStyle) DrawLineDecoration(gr, origLine, width - lift, height);


                    // Fills the rest of the cell with ". . ." made of count dots. count is the
                    // free width divided by the width of one " ." step. Example: 30 free pixels
                    // and a 5-pixel step give 6 dots. The row is right-aligned to the column end,
                    // or stops where right-aligned text begins.
                    if (xl.Contains("dot-padding-right") && !string.IsNullOrEmpty(l))
                    {
                        var r = gr.MeasureString(". .", FontData);
                        var x = gr.MeasureString(".", FontData);
                        int diff = tableSize[i] + WidthSpacing - fullLen;

                        int count = (int)(diff / (r.Width - x.Width));
                        if (count >= 2)
                        {
                            string line = ".";
                            for (int n = 0; n < count - 1; n++)
                                line += " .";
                            int rightAddi = 0;
                            if (xl.Contains("r")) rightAddi = len;

                            var actual = gr.MeasureString(line, FontData);
                            lift = -(tableSize[i] + WidthSpacing - (int)Math.Round(actual.Width, MidpointRounding.AwayFromZero) - rightAddi);
                            gr.DrawString(line, FontData, Brushes.Black, width - lift, height);
                        }
                    }

                    // Underline in the gap below the row. Variants starting with a space are
                    // indented 2 units, and spaced variants are dashed 6 units on and 6 off. A
                    // line-level tag applies to every cell.
                    if (xl.Contains("_") || xl.Contains("_ _") || xl.Contains(" __") || xl.Contains(" _ _"))
                    {
                        var p = new Pen(Color.Black, SmallLines);
                        int paddingLeft = xl.Contains(" __") || xl.Contains(" _ _") ? SmallLines * 2 : 0;

                        if (xl.Contains("_ _") || xl.Contains(" _ _"))
                        {
                            p.DashStyle = DashStyle.Custom;
                            p.DashPattern = new float[] { 6 * SmallLines, 6 * SmallLines };
                        }

                        gr.DrawLine(p, width + paddingLeft, my, width + tableSize[i] + WidthSpacing, my);
                    }
                    // The same variants with '-' draw a line through the middle of the row
                    // instead.
                    if (xl.Contains("-") || xl.Contains("- -") || xl.Contains(" --") || xl.Contains(" - -"))
                    {
                        var p = new Pen(Color.Black, SmallLines);
                        int paddingLeft = xl.Contains(" --") || xl.Contains(" - -") ? SmallLines * 2 : 0;

                        if (xl.Contains("- -") || xl.Contains(" - -"))
                        {
                            p.DashStyle = DashStyle.Custom;
                            p.DashPattern = new float[] { 6 * SmallLines, 6 * SmallLines };
                        }

                        gr.DrawLine(p, width + paddingLeft, (my + height) / 2, width + tableSize[i] + WidthSpacing, (my + height) / 2);
                    }

                    // Header rows spread the spare paper width over the gaps between cells; other
                    // rows move by the column width. Example: paper 200, texts 80, spacing 2,
                    // three cells: each step is 118 / 2 = 59 plus the cell's text length.
                    if (xl.Contains("header"))
                        width += Math.Max(0, (paperTotalWidth - tableTotalWidth - WidthSpacing) / Math.Max((spl.Count - 1), 1) + len);
                    else
                        width += tableSize[i] + WidthSpacing;
                }

                height += FontData.Height + HeightSpacing;
            }
        }





        /// <summary>
        /// An empty width array is replaced by one zero-width column so that the per-column arrays
        /// below have at least one entry. The Graphics state is saved and restored, so the caller's
        /// rendering hint survives.
        /// </summary>
        public void Draw(string content, bool noStyle, int[] tableSize, int paperTotalWidth, Graphics gr)
        {

            if (tableSize.Length == 0) tableSize = new int[] { 0 };


            var state = gr.Save();
            try
            {
                gr.TextRenderingHint = TextRenderingHint;

                // Must match the padding in CalcSize; otherwise the drawn text would not fit the
                // widths measured there.
                if (KlammerSpacingWorkaround)
                {
                    //Workaround:
                    // --Dirty fix on Zusi 3-Generation Bfpl generated Pfeil-Namen.
                    var lmt = content.Split(new string[] { "〉" }, StringSplitOptions.None);
                    for (int n = 0; n < lmt.Length - 1; n++)

                        if (string.IsNullOrEmpty(lmt[n])) { }
                        else if (char.IsNumber(lmt[n], lmt[n].Length - 1)) lmt[n] += " ";
                        else if (lmt[n][lmt[n].Length - 1] == 165) lmt[n] += " ";

                    content = string.Join("〉", lmt);
                    // -Ende-
                }

                var lines = new List<string>(content.Split(new string[] { Environment.NewLine }, StringSplitOptions.None));

                // Merges the per-column sawtooth maxima and tunnel flags across all rows, sized to
                // tableSize, as CalcSize does. DrawTunnel and DrawText need the merged values to
                // rebuild CalcSize's column extras.
                int[] saeg = null;
                bool[] tunn = null;
                foreach (string li in lines)
                {
                    var ln = li;
                    var spl = new List<string>(ln.Split(new string[] { "\t" }, StringSplitOptions.None));
                    string sty;
                    if (noStyle || spl.Count <= 1) sty = "";
                    else
                    {
                        sty = spl[spl.Count - 1];
                        spl.RemoveAt(spl.Count - 1);
                    }


                    var saeg2 = ExtractSaegezahnCountStyle(sty, tableSize.Length);
                    if (saeg == null) saeg = saeg2;
                    else for (int n = 0; n < Math.Min(saeg.Length, saeg2.Length); n++)
                        {
                            saeg[n] = Math.Max(saeg[n], saeg2[n]);
                        }

                    bool[] t1, t2;
                    ExtractTunnelStyle(sty, tableSize.Length, out t1, out t2);
                    if (tunn == null)
                    {
                        tunn = t1;
                        for (int n = 0; n < tunn.Length; n++)
                        {
                            if (t2[n]) tunn[n] = true;
                        }
                    }
                    else
                    {
                        for (int n = 0; n < Math.Min(tunn.Length, t1.Length); n++)
                        {
                            if (t1[n]) tunn[n] = true;
                            if (t2[n]) tunn[n] = true;
                        }
                    }
                }



                // Table width used for the full-width horizontal rules.
                int tableTotalWidth = 0;
                foreach (int l in tableSize)
                    tableTotalWidth += l + WidthSpacing;




                // Backgrounds come first so that line art and text are painted on top of them.
                DrawGrid(lines, noStyle, tableSize, gr, tableTotalWidth);
                DrawSagz(lines, noStyle, tableSize, gr, paperTotalWidth, saeg);
                DrawTunnel(lines, noStyle, tableSize, gr, paperTotalWidth, saeg);
                DrawText(lines, noStyle, tableSize, gr, paperTotalWidth, saeg, tunn);
            }
            finally
            {
                gr.Restore(state);
            }

        }


        public static string StreamlineContent(string s1)
        {
            var pos = s1.Split('@');
            for (var x = 1; x < pos.Length; x += 2)
            {
                if ((pos[x] == "[" && x + 2 < pos.Length && pos[x + 2] == "]") || (pos[x] == "(" && x + 2 < pos.Length && pos[x + 2] == ")") || (pos[x] == "!(" && x + 2 < pos.Length && pos[x + 2] == ")"))
                {
                    var p = pos[x + 1];
                    // The arrow token becomes no-break space, space, no-break space, which keeps
                    // room for the arrow that DrawLineDecoration paints. The "-Ende" suffixes and
                    // brackets are dropped, ')' becomes a space, and the segment is padded with
                    // no-break spaces.
                    p = p.Replace("[←]", "[\u00A0 \u00A0]");
                    p = p.Replace("]-Ende", "");
                    p = p.Replace("[", "");
                    p = p.Replace("]", "");
                    p = p.Replace(")-Ende", "");
                    p = p.Replace("(", "");
                    p = p.Replace(")", " ");
                    p = "\u00A0" + p + "\u00A0";

                    pos[x + 1] = p;
                }
                pos[x] = "";
            }

            return string.Join("", pos);
        }

        /// <summary>
        /// Parses the markup the same way as StreamlineContent and draws a box, ellipse, filled
        /// dot, end stroke or arrow over each bracketed segment. line collects the streamlined text
        /// before the segment, so each box is located by measuring the segment's character range in
        /// line + p.
        /// </summary>
        private void DrawLineDecoration(Graphics gr, string s1, int width, int height)
        {
            var pos = s1.Split('@');

            string line = "";
            for (var x = 1; x < pos.Length; x += 2)
            {
                line += pos[x - 1];
                if ((pos[x] == "[" && x + 2 < pos.Length && pos[x + 2] == "]") || (pos[x] == "(" && x + 2 < pos.Length && pos[x + 2] == ")") || (pos[x] == "!(" && x + 2 < pos.Length && pos[x + 2] == ")"))
                {
                    var p = pos[x + 1];
                    bool roundRect = pos[x] == "(" || pos[x] == "!(";
                    bool dot = pos[x] == "!(";
                    bool hasEnd = p.Contains("]-Ende") || p.Contains(")-Ende");
                    bool hasArrow = p.Contains("[←]");

                    p = p.Replace("[←]", "[\u00A0 \u00A0]");
                    p = p.Replace("]-Ende", "");
                    p = p.Replace("[", "");
                    p = p.Replace("]", "");
                    p = p.Replace(")-Ende", "");
                    p = p.Replace("(", "");
                    p = p.Replace(")", " ");
                    p = "\u00A0" + p + "\u00A0";

                    // The padded measurement only sizes a layout rectangle large enough for the
                    // range measurement below.
                    var bef = gr.MeasureString("a←ab" + line + p + line + "\u00A0", FontData);
                    var f = StringFormat.GenericDefault;
                    f.SetMeasurableCharacterRanges(new[] { new CharacterRange(line.Length, p.Length) });

                    var r = new RectangleF(width, height, bef.Width, bef.Height);
                    var regs = gr.MeasureCharacterRanges(line + p, FontData, r, f);


                    var container = regs[0].GetBounds(gr);
                    // The box is narrowed by 1 pixel on each side and raised by 1 pixel.
                    var containerRec = new Rectangle((int)container.X + 1, (int)container.Y - 1, (int)container.Width - 2, (int)container.Height);
                    //Workaround for correct border latch.

                    if (hasArrow)
                    {
                        // An arrow box becomes a square with the smaller side, aligned to the
                        // bottom, and its side is rounded down to a multiple of 6. Example: 20
                        // becomes 20/3 = 6, /2 = 3, *3*2 = 18.
                        containerRec = new Rectangle(containerRec.Location + new Size(0, containerRec.Height - Math.Min(containerRec.Width, containerRec.Height)), new Size(Math.Min(containerRec.Width, containerRec.Height), Math.Min(containerRec.Width, containerRec.Height)));
                        containerRec = new Rectangle(containerRec.Location, new Size(containerRec.Width / 3 / 2 * 3 * 2, containerRec.Width / 3 / 2 * 3 * 2));
                    }

                    // "!(" draws a filled black circle whose diameter is the mean of the box's
                    // width and height. The content "I" adds a white bar with short serifs, and
                    // "-Ende" adds a diagonal over the unmodified box.
                    if (dot)
                    {
                        var rx = containerRec;
                        containerRec = new Rectangle(new Point(containerRec.X, containerRec.Y + (containerRec.Height - containerRec.Width) / 4), new Size((containerRec.Height + containerRec.Width) / 2, (containerRec.Height + containerRec.Width) / 2));

                        gr.DrawEllipse(new Pen(Color.Black, SmallLines), containerRec);
                        gr.FillEllipse(new SolidBrush(Color.Black), containerRec);
                        if (p == "\u00A0I \u00A0" || p == "\u00A0I\u00A0")
                        {
                            var center = containerRec.Location + new Size(containerRec.Width / 2, containerRec.Height / 2);
                            gr.DrawLine(new Pen(Color.White, SmallLines), center + new Size(0, -containerRec.Height / 3), center + new Size(0, containerRec.Height / 3));
                            gr.DrawLine(new Pen(Color.White, SmallLines), center + new Size(-SmallLines, containerRec.Height / 3), center + new Size(SmallLines, containerRec.Height / 3));
                            gr.DrawLine(new Pen(Color.White, SmallLines), center + new Size(-SmallLines, -containerRec.Height / 3), center + new Size(SmallLines, -containerRec.Height / 3));
                        }

                        // Storing the rewritten text lets the next marker's offset be measured
                        // against the same text that was drawn.
                        pos[x + 1] = p;
                        if (hasEnd) gr.DrawLine(new Pen(Color.Black, SmallLines), rx.Location + new Size(containerRec.Width, 0), rx.Location + new Size(0, rx.Height));
                        continue;
                    }

                    if (roundRect) gr.DrawEllipse(new Pen(Color.Black, SmallLines), containerRec);
                    else gr.DrawRectangle(new Pen(Color.Black, SmallLines), containerRec);

                    // An end mark is a diagonal from the box's top-right to its bottom-left
                    // corner.
                    if (hasEnd) gr.DrawLine(new Pen(Color.Black, SmallLines), containerRec.Location + new Size(containerRec.Width, 0), containerRec.Location + new Size(0, containerRec.Height));

                    if (hasArrow)
                    {
                        // Left-pointing arrow inside the square: tip at the left middle, head up
                        // to half the side, and a shaft from one third to two thirds of the height
                        // reaching the right edge.
                        var points = new[]
                        {
                            new Point(containerRec.X, containerRec.Y + containerRec.Width/2),
                            new Point(containerRec.X + containerRec.Height/2, containerRec.Y),

                            new Point(containerRec.X + containerRec.Height/2, containerRec.Y + containerRec.Width/3),
                            new Point(containerRec.X + containerRec.Height, containerRec.Y + containerRec.Width/3),

                            new Point(containerRec.X + containerRec.Height, containerRec.Y + containerRec.Width*2/3 + 1),
                            new Point(containerRec.X + containerRec.Height/2, containerRec.Y + containerRec.Width*2/3 + 1),

                            new Point(containerRec.X + containerRec.Height/2, containerRec.Y + containerRec.Width),
                            new Point(containerRec.X, containerRec.Y + containerRec.Width/2)
                        };

                        gr.FillPolygon(new SolidBrush(Color.Black), points);
                    }

                    pos[x + 1] = p;
                }
                pos[x] = "";
            }
        }



        /// <summary>
        /// Collects every '|', '!' and '.' of the style in order and pads with '.' up to stretchup.
        /// The separator before a column's tags is that column's left border. Example: "b|c!r" with
        /// 4 gives ['|','!','.','.']. Longer results are not shortened.
        /// </summary>
        public static char[] ExtractBorderStyles(string s1, int stretchup)
        {
            List<char> ls = new List<char>();
            foreach (Char c in s1)
                if (c == '|' || c == '!' || c == '.')
                    ls.Add(c);
            for (int n = ls.Count; n < stretchup; n++)
                ls.Add('.');
            return ls.ToArray();
        }


        /// <summary>
        /// Returns the saege count per column. Each column's tags are followed by the line tags and
        /// the last "saege=N" wins, so a line-level value overrides the column's. Example:
        /// "saege=1|x|saege=2" with 3 gives [1,1,1]. Missing columns take the line-level count or
        /// 0, and a non-numeric N throws.
        /// </summary>
        public static int[] ExtractSaegezahnCountStyle(string s1, int stretchup)
        {
            if (s1.Contains("\t"))
                throw new ArgumentOutOfRangeException(s1);
            var lmt = new List<string>(s1.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));


            var rmt = new List<int>();

            var colr = lmt[0];
            var colrs = new List<string>(colr.Split(new string[] { "," }, StringSplitOptions.None));
            lmt.RemoveAt(0);
            foreach (string li in lmt)
            {
                var l = li;
                var ls = new List<string>(l.Split(new string[] { "," }, StringSplitOptions.None));
                ls.AddRange(colrs);
                int countV = 0;
                foreach (string ln in ls)
                {
                    var l2 = ln;
                    var ls2 = l2.Split(new string[] { "=" }, StringSplitOptions.None);
                    if (ls2[0] == "saege")
                        countV = int.Parse(ls2[ls2.Length - 1]);
                }
                rmt.Add(countV);
            }

            int countV2 = 0;
            foreach (string line in colrs)
            {
                var l2 = line;
                var ls2 = l2.Split(new string[] { "=" }, StringSplitOptions.None);
                if (ls2[0] == "saege")
                    countV2 = int.Parse(ls2[ls2.Length - 1]);
            }


            for (int n = rmt.Count; n < stretchup; n++)
                rmt.Add(countV2);
            return rmt.ToArray();
        }


        /// <summary>
        /// Per-column tunnel start ("t[") and end ("]t") flags. A line-level tag marks every
        /// column, and columns beyond the style take the line-level flags.
        /// </summary>
        public static void ExtractTunnelStyle(string s1, int stretchup, out bool[] start, out bool[] end)
        {

            if (s1.Contains("\t"))
                throw new ArgumentOutOfRangeException(s1);
            var lmt = new List<string>(s1.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));


            var rmt = new List<bool>();
            var rmt2 = new List<bool>();

            var colr = lmt[0];
            var colrs = new List<string>(colr.Split(new string[] { "," }, StringSplitOptions.None));
            lmt.RemoveAt(0);
            foreach (string l in lmt)
            {
                var ls = new List<string>(l.Split(new string[] { "," }, StringSplitOptions.None));
                ls.AddRange(colrs);

                rmt.Add(ls.Contains("t["));
                rmt2.Add(ls.Contains("]t"));
            }

            bool start2 = colrs.Contains("t["), end2 = colrs.Contains("]t");
            for (int n = rmt.Count; n < stretchup; n++)
            {
                rmt.Add(start2);
                rmt2.Add(end2);
            }
            start = rmt.ToArray();
            end = rmt2.ToArray();
        }


        /// <summary>
        /// Per-column "colored" flags. A line-level tag colors every column, including those padded
        /// up to stretchup.
        /// </summary>
        public static bool[] ExtractBackcolorStyles(string s1, int stretchup)
        {
            var lmt = new List<string>(s1.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));


            var rmt = new List<bool>();

            var colr = lmt[0];
            var colrs = new List<string>(colr.Split(new string[] { "," }, StringSplitOptions.None));
            lmt.RemoveAt(0);
            foreach (string l in lmt)
            {
                var ls = new List<string>(l.Split(new string[] { "," }, StringSplitOptions.None));
                ls.AddRange(colrs);

                rmt.Add(ls.Contains("colored"));
            }

            for (int n = rmt.Count; n < stretchup; n++)
            {
                rmt.Add(colrs.Contains("colored"));
            }

            return rmt.ToArray();
        }



        /// <summary>
        /// Returns FontData itself when no style tag applies, so callers must not dispose the
        /// result. "font-height-lines-N[-F]" sizes the font to N rows plus N-1 gaps, plus base size
        /// times F / 10^digits(F). Example: base 8, spacing 3, "font-height-lines-2-5" gives 16 + 3
        /// + 4 = 23.
        /// </summary>
        private Font GetFontWithStyle(List<string> style)
        {
            var rFont = FontData;
            var size = rFont.Size;
            if (style != null)
            {
                foreach (var l in style)
                {
                    if (l.StartsWith("font-height-lines-"))
                    {
                        int newFactor = 0;
                        var parts = l.Split(new string[] { "-" }, StringSplitOptions.None);
                        if (int.TryParse(parts[3], out newFactor))
                        {
                            size = rFont.Size * newFactor + HeightSpacing * (newFactor - 1);
                            if (parts.Length > 4 && int.TryParse(parts[4], out newFactor))
                                size += rFont.Size * newFactor / (float)Math.Pow(10, parts[4].Length);
                        }
                    }
                }
            }



            // A new Font is built only for i, b, s, ul or a changed size; those four tags add
            // italic, bold, strikeout and underline.
            if (style != null && (style.Contains("i") || style.Contains("b") || style.Contains("s") || style.Contains("ul") || size != rFont.Size))
            {
                var fStyle = rFont.Style;
                if (style.Contains("i")) fStyle |= FontStyle.Italic;
                if (style.Contains("b")) fStyle |= FontStyle.Bold;
                if (style.Contains("s")) fStyle |= FontStyle.Strikeout;
                if (style.Contains("ul")) fStyle |= FontStyle.Underline;
                rFont = new Font(rFont.FontFamily, size, fStyle, rFont.Unit, rFont.GdiCharSet, rFont.GdiVerticalFont);
            }
            return rFont;
        }

        /// <summary>
        /// Returns the x offset at which the string's first character range starts, truncated to an
        /// integer. DrawText uses it to compensate for the leading offset of the first glyph.
        /// </summary>
        private int MeasureStringStartupLength(Graphics gr, string s1, List<string> style)
        {
            var font = GetFontWithStyle(style);

            var fmt = StringFormat.GenericDefault;
            var size = gr.MeasureString(s1, font);
            fmt.SetMeasurableCharacterRanges(new[] { new CharacterRange(0, s1.Length) });
            var r = new RectangleF(0, 0, size.Width, size.Height);


            //~ startup
            var r2 = gr.MeasureCharacterRanges(s1 + " ", font, r, fmt);
            var t2 = r2[0].GetBounds(gr);
            return (int)t2.X;
        }

        /// <summary>
        /// Width of s1 alone, rounded away from zero. Padding on both sides keeps leading and
        /// trailing spaces and glyph overhangs inside the measured range, which covers only s1.
        /// </summary>
        private int MeasureStringLength(Graphics gr, string s1, List<string> style)
        {
            var font = GetFontWithStyle(style);

            // With 〉 present, the character at index Length-2 is removed before measuring.
            if (KlammerSpacingWorkaround && s1.Contains("〉") && s1.Length > 1)
            {
                //Workaround:
                // -Remove Whitespace-Character(165).-
                s1 = s1.Remove(s1.Length - 2, 1);
            }

            var fmt = StringFormat.GenericDefault;
            var size = gr.MeasureString("a←ab " + s1 + " a←ab", font);
            fmt.SetMeasurableCharacterRanges(new[] { new CharacterRange("a←ab ".Length, s1.Length) });
            var r = new RectangleF(0, 0, size.Width, size.Height);


            var r2 = gr.MeasureCharacterRanges("a←ab " + s1 + " a←ab", font, r, fmt);
            var t2 = r2[0].GetBounds(gr);
            return (int)Math.Round(t2.Width, MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// Returns one value per line, NaN when the line has no "laufweg-" tag. The first tag
        /// anywhere in the style is used, and "laufweg-A-B" is read as A.B with invariant culture.
        /// Appending "--" keeps the indexes valid: "laufweg-12" parses as "12." = 12, and
        /// "laufweg-3-5" as 3.5.
        /// </summary>
        public static float[] ExtractLaufwege(string contentWithStyle)
        {
            var lmt = new List<string>(contentWithStyle.Split(new string[] { Environment.NewLine }, StringSplitOptions.None));

            var colm = new List<float>();
            foreach (var l in lmt)
            {
                var ls = new List<string>(l.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty;
                if (ls.Count <= 1) sty = "";
                else
                {
                    sty = ls[ls.Count - 1];
                    ls.RemoveAt(ls.Count - 1);
                }

                var stys = new List<string>(sty.Split(new string[] { ",", "|", "!", "." }, StringSplitOptions.None));
                float fl = float.NaN;

                foreach (var s in stys)
                    if (s.StartsWith("laufweg-"))
                    {
                        var fs = (s + "--").Split(new string[] { "-" }, StringSplitOptions.None);
                        fl = float.Parse(fs[1] + "." + fs[2], NumberFormatInfo.InvariantInfo);
                        break;
                    }

                colm.Add(fl);
            }

            return colm.ToArray();
        }



        /// <summary>
        /// Wraps before a row once the counted rows, including that row and its footnotes, exceed
        /// maxLines. Example: with 3, the fourth counted row starts a new page.
        /// </summary>
        public static string[] CrateMultipage(string content, bool noStyle, int maxLines)
        {
            return CrateMultipage(content, noStyle, (currentPage) => currentPage.Count > maxLines, false);
        }

        public static string[] CrateMultipage(string content, bool noStyle, Func<List<string>, bool> mustWrapBefore, bool delegateSupportsSpacelines)
        {
            var timetables = new List<string>();
            CrateMultipage(content, noStyle, mustWrapBefore, delegateSupportsSpacelines, timetable1 => timetables.Add(timetable1));
            return timetables.ToArray();
        }

        /// <summary>
        /// Feeds each finished page to addTimetable. pageRows is the page's output and includes
        /// invisible rows. currTtRows is what mustWrapBefore sees. wrCounter and rCounter are the
        /// insertion points before the footnotes, which therefore gather below the body.
        /// currRepeats holds multipage-repeat rows that head every later page. multipages and
        /// multipagesRep hold, per column, the cells and styles collected from rcA/rcB rows for
        /// reinsertion after a break.
        /// </summary>
        public static void CrateMultipage(string content, bool noStyle, Func<List<string>, bool> mustWrapBefore, bool delegateSupportsSpacelines, Action<string> addTimetable)
        {
            var currRepeats = new List<string>();
            var allLines = content.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);

            var pageRows = new List<string>();
            var currTtRows = new List<string>();

            var counter = 0;
            var wrCounter = 0;
            var rCounter = 0;
            var multipages = new List<List<string>>();
            var multipagesRep = new List<List<string>>();
            var progressedLines = -1;
            foreach (var li in allLines)
            {
                progressedLines++;
                var line = li;
                var spl = new List<string>(line.Split(new string[] { "\t" }, StringSplitOptions.None));
                string sty = "";
                // With styles on, the last cell is taken as the style even when the line has only
                // one cell.
                if (!noStyle) sty = spl[spl.Count - 1];
                var col = new List<string>(sty.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                var lineStyle = col[0];
                var los = new List<string>(lineStyle.Split(new string[] { "," }, StringSplitOptions.None));
                col.RemoveAt(0);
                var footnotes = new List<string>();


                // A line carrying footnote-defines- is skipped where it stands. For each
                // footnote-uses-X tag, the first line at or after the current one that defines X
                // is copied below the using line, so footnotes follow their first use onto its
                // page.
                bool abort = false;
                foreach (var fl in los)
                    if (fl.StartsWith("footnote-defines-")) { abort = true; break; }
                    else if (!fl.StartsWith("footnote-uses-")) continue;
                    else
                    {
                        var pos = fl.Replace("footnote-uses-", "footnote-defines-");
                        var search = -1;

                        foreach (var m in allLines)
                        {
                            search++;
                            if (search < progressedLines) continue;

                            var s = new List<string>(m.Split(new string[] { "\t" }, StringSplitOptions.None));
                            var fs = new List<string>(s[s.Count - 1].Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                            var fsl = new List<string>(fs[0].Split(new string[] { "," }, StringSplitOptions.None));
                            fs.RemoveAt(0);

                            if (!fsl.Contains(pos)) continue;
                            footnotes.Add(m);
                            break;
                        }
                    }

                if (abort) continue;

                // Any underline tag on the line or a cell makes the wrap check count one extra
                // blank row. The blank is removed again afterwards unless a break rebuilt the
                // list.
                bool anyDoubledTopLines = false;
                anyDoubledTopLines = anyDoubledTopLines || los.Contains("_") || los.Contains("_ _") || los.Contains(" __") || los.Contains(" _ _");


                int innerCounter = -1;
                //Collect, calc and load of repeated elements.
                foreach (var spl2T in col)
                {
                    innerCounter++;
                    var spl2 = new List<string>(spl2T.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries));

                    anyDoubledTopLines = anyDoubledTopLines || spl2.Contains("_") || spl2.Contains("_ _") || spl2.Contains(" __") || spl2.Contains(" _ _");


                    if (!(spl2.Contains("rcA") || spl2.Contains("rcB"))) continue;

                    //Improved Multipage
                    while (multipages.Count <= innerCounter) multipages.Add(new List<string>());
                    while (multipagesRep.Count <= innerCounter) multipagesRep.Add(new List<string>());

                    // rcA starts a new group for its column and rcB extends it. Each entry keeps
                    // the cell text and the line tags joined with the cell tags.
                    if (spl2.Contains("rcA"))
                    {
                        multipages[innerCounter].Clear();
                        multipagesRep[innerCounter].Clear();
                    }
                    multipages[innerCounter].Add(spl.Count <= innerCounter ? "" : spl[innerCounter]);
                    multipagesRep[innerCounter].Add(lineStyle + (!string.IsNullOrEmpty(lineStyle) && !string.IsNullOrEmpty(spl2T) ? "," : "") + spl2T);
                }


                // Invisible rows are counted for wrapping only when the predicate handles spacing
                // rows itself.
                if (delegateSupportsSpacelines || !los.Contains("invisible"))
                {
                    currTtRows.Insert(rCounter, line);
                    rCounter++;
                    currTtRows.AddRange(footnotes);

                    if (anyDoubledTopLines) currTtRows.Insert(rCounter, "");

                    // Breaks only when the page already holds at least one row, so an oversized
                    // single row still gets its own page. The current line is not in the emitted
                    // page; it opens the next one.
                    if (counter > 0 && mustWrapBefore(currTtRows) && pageRows.Count > 0)
                    {
                        //Finish.
                        addTimetable(String.Join(Environment.NewLine, pageRows.ToArray()));
                        pageRows.Clear();
                        currTtRows.Clear();

                        counter = 0;

                        pageRows.AddRange(currRepeats);
                        // Only with styles on and no spaceline support are invisible repeats left
                        // out of the counted rows. They still go into pageRows so their width
                        // effects carry over to the new page.
                        if (delegateSupportsSpacelines || noStyle) currTtRows.AddRange(currRepeats);
                        else
                        {
                            foreach (var l in currRepeats)
                            {
                                var spl2 = l.Split(new string[] { "\t" }, StringSplitOptions.None);
                                var repeatStyle = spl2[spl2.Length - 1];
                                var stys = new List<string>(repeatStyle.Split(new string[] { "|", "!", "." }, StringSplitOptions.None));
                                var stysl = new List<string>(stys[0].Split(new string[] { "," }, StringSplitOptions.None));
                                stys.RemoveAt(0);

                                if (!stysl.Contains("invisible")) currTtRows.Add(l);
                            }
                        }
                        wrCounter = pageRows.Count;
                        rCounter = currTtRows.Count;

                        // New page order in pageRows: repeats, then the rebuilt rc rows, then the
                        // current line (inserted at wrCounter below) and its footnotes.
                        currTtRows.Insert(rCounter, line); rCounter++;
                        currTtRows.AddRange(footnotes);

                        int maxInsert = 0;
                        foreach (var ln in multipages)
                            if (ln.Count > maxInsert) maxInsert = ln.Count;
                        // The current line's separator characters serve as a template for the
                        // rebuilt rows' style strings.
                        var stys2 = new List<string>();
                        foreach (var li2 in sty)
                            switch (li2)
                            {
                                case '!':
                                case '|':
                                case '.':
                                    stys2.Add(li2.ToString());
                                    break;

                                default:
                                    continue;
                            }

                        // Builds one row per group depth n, from each column's n-th remembered
                        // cell or an empty cell. Each column's style is the remembered style, or
                        // the current line's tags where the group is shorter. Underline tags are
                        // removed so the rebuilt rows do not add line-height placeholders.
                        for (int n = 0; n < maxInsert; n++)
                        {
                            var newline = new List<string>();
                            foreach (var l in multipages)
                                if (l.Count > n) newline.Add(l[n]);
                                else newline.Add("");
                            int h = 0;
                            var further = new List<string>();
                            if (stys2.Count > 0)
                            {

                                further.Add(stys2[0]);
                                foreach (var l in multipagesRep)
                                {
                                    h++;
                                    string stys3;
                                    if (l.Count > n) stys3 = l[n];
                                    else
                                    {
                                        if (string.IsNullOrEmpty(lineStyle) && string.IsNullOrEmpty(col[h - 1]))
                                            stys3 = " ";
                                        else if (string.IsNullOrEmpty(lineStyle) || string.IsNullOrEmpty(col[h - 1]))
                                            stys3 = lineStyle + col[h - 1];
                                        else stys3 = lineStyle + "," + col[h - 1];
                                    }
                                    var exp = new List<string>(stys3.Split(new string[] { "," }, StringSplitOptions.None));
                                    exp.Remove("_");
                                    exp.Remove(" __");
                                    exp.Remove("_ _");
                                    exp.Remove(" _ _");
                                    stys3 = string.Join(",", exp.ToArray());
                                    further.Add(stys3);
                                    further.Add(stys2[h]);
                                }
                                h++;
                                // Columns past the remembered groups get an empty cell and a blank
                                // style segment.
                                for (; h < stys2.Count; h++)
                                {
                                    newline.Add("");
                                    further.Add(" ");
                                    further.Add(stys2[h]);
                                }
                            }
                            newline.Add(string.Join("", further.ToArray()));
                            pageRows.Add(string.Join("\t", newline.ToArray()));

                            currTtRows.Insert(rCounter, string.Join("\t", newline.ToArray()));
                            wrCounter++;
                            rCounter++;
                        }
                        // The blank placeholder did not survive the rebuild, so nothing must be
                        // removed after the break.
                        anyDoubledTopLines = false;
                    }

                    if (anyDoubledTopLines) currTtRows.RemoveAt(rCounter);
                }

                pageRows.Insert(wrCounter, line); wrCounter++;
                pageRows.AddRange(footnotes);

                counter++;
                // Clearing runs before adding, so a line tagged with both clears earlier repeats
                // and then becomes the only one.
                if (los.Contains("multipage-repeat-clear")) currRepeats.Clear();
                // A repeat row appears on its own page and at the head of every later page.
                // multipage-visible and multipage-do-width-calculation drop the matching tags from
                // the copies only. The cell tags are kept by appending the style after its
                // line-level part.
                if (los.Contains("multipage-repeat"))
                {
                    var repeatTags = new List<string>(los);
                    if (los.Contains("multipage-visible")) repeatTags.Remove("invisible");
                    if (los.Contains("multipage-do-width-calculation")) repeatTags.Remove("no-width-calculation");


                    string repeatStyle = string.Join(",", repeatTags.ToArray()) + sty.Remove(0, lineStyle.Length);

                    var spl2 = new List<string>(line.Split(new string[] { "\t" }, StringSplitOptions.None));
                    if (!noStyle)
                    {
                        spl2.RemoveAt(spl2.Count - 1);
                        spl2.Add(repeatStyle);
                    }

                    currRepeats.Add(string.Join("\t", spl2.ToArray()));
                }
            }

            // Emits the last page when at least one row was added after the last break; empty
            // content still yields one page with an empty row.
            if (counter > 0) addTimetable(String.Join(Environment.NewLine, pageRows.ToArray()));
        }
    }
}
