/*
 * Stores settings as named values under one registry key and caches them in three hashtables.
 * Derived classes seed these tables with defaults, from a hashtable or from a text file of quoted
 * "key"="value" lines, then refresh them from the key and write them back. The usual order is:
 * construct, open or create the key (which sets m_regKey), seed defaults, then load. Loading only
 * updates names already seeded, except for a wildcard pass that adds matching names as strings.
 * Rectangles, colours, image offsets and link labels are kept as bracketed comma lists and split
 * by ParseString. Setters write to the registry first and update the cache only when that write
 * succeeds.
 */
namespace ADFinder
{
    using System;
    using System.Collections;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using Microsoft.Win32;

    public class Reg_Base
    {
        /// <summary>
        /// Numeric settings; the load converts each matching registry value with Convert.ToInt32.
        /// </summary>
        protected Hashtable hTableInt = new Hashtable();
        /// <summary>
        /// Loaded like hTableInt, but never written by WriteDefaultValuesToRegistry and never
        /// updated by SetKeyValue.
        /// </summary>
        protected Hashtable hTableIntHidden = new Hashtable();
        /// <summary>
        /// Text settings, including the bracketed composite values read by the Ui and Info helpers.
        /// </summary>
        protected Hashtable hTableStr = new Hashtable();
        /// <summary>
        /// Null until RegOpenSubKey or RegCreateSubKey is called; every load, write and set goes
        /// through it, and IsValid reports whether it is set.
        /// </summary>
        protected RegistryKey m_regKey;
        /// <summary>
        /// True selects HKEY_CURRENT_USER; false selects HKEY_LOCAL_MACHINE.
        /// </summary>
        private bool m_bCurrentUser = true;
        private bool m_IsRegistryWriteable = true;
        private string m_szRegPath = string.Empty;

        public Reg_Base()
        {
        }

        public Reg_Base(bool bCurrentUser, string regPath, bool bWritable)
        {
            this.m_bCurrentUser = bCurrentUser;
            this.m_szRegPath = regPath;
            this.m_IsRegistryWriteable = bWritable;
        }

        /// <summary>
        /// Without a reader, the default is added with Hashtable.Add, which throws
        /// ArgumentException if the key is already present. With a reader, the value comes from the
        /// file; if the file lacks the key, the table is left unchanged and no default is added.
        /// </summary>
        protected void AddHashTable(StreamReader sr, Hashtable hTable, string hKeyStr, string hValStr)
        {
            if (sr == null)
            {
                hTable.Add(hKeyStr, hValStr);
            }
            else
            {
                string fileVal = ReadRegitryValFromFile(hKeyStr, sr);
                if (fileVal != null)
                {
                    if (hTable.Contains(hKeyStr))
                    {
                        hTable[hKeyStr] = fileVal;
                    }
                    else
                    {
                        hTable.Add(hKeyStr, fileVal);
                    }
                }
            }
        }

        protected void AddHashTable(StreamReader sr, Hashtable hTable, string hKeyStr, int hValInt)
        {
            if (sr == null)
            {
                hTable.Add(hKeyStr, hValInt);
            }
            else
            {
                string fileVal = ReadRegitryValFromFile(hKeyStr, sr);
                if (fileVal != null)
                {
                    if (hTable.Contains(hKeyStr))
                    {
                        // File text must be a valid integer; a FormatException from
                        // Convert.ToInt32 is not caught here and reaches the caller.
                        hTable[hKeyStr] = Convert.ToInt32(fileVal);
                    }
                    else
                    {
                        hTable.Add(hKeyStr, Convert.ToInt32(fileVal));
                    }
                }
            }
        }

        /// <summary>
        /// A null source table means "use the literal default", which always overwrites. A non-null
        /// source copies only keys it contains, storing the source's object as it is, so an entry
        /// in an integer table may end up holding whatever type the source held.
        /// </summary>
        protected void AddHashTable(Hashtable hTableFromFile, Hashtable hTable, string hKeyStr, int hValInt)
        {
            if (hTableFromFile == null)
            {
                if (hTable.ContainsKey(hKeyStr))
                {
                    hTable[hKeyStr] = hValInt;
                }
                else
                {
                    hTable.Add(hKeyStr, hValInt);
                }
            }
            else if (hTableFromFile.Contains(hKeyStr))
            {
                if (hTable.ContainsKey(hKeyStr))
                {
                    hTable[hKeyStr] = hTableFromFile[hKeyStr];
                }
                else
                {
                    hTable.Add(hKeyStr, hTableFromFile[hKeyStr]);
                }
            }
        }

        protected void AddHashTable(Hashtable hTableFromFile, Hashtable hTable, string hKeyStr, string hValStr)
        {
            if (hTableFromFile == null)
            {
                if (hTable.ContainsKey(hKeyStr))
                {
                    hTable[hKeyStr] = hValStr;
                }
                else
                {
                    hTable.Add(hKeyStr, hValStr);
                }
            }
            else if (hTableFromFile.Contains(hKeyStr))
            {
                if (hTable.ContainsKey(hKeyStr))
                {
                    hTable[hKeyStr] = hTableFromFile[hKeyStr];
                }
                else
                {
                    hTable.Add(hKeyStr, hTableFromFile[hKeyStr]);
                }
            }
        }

        /// <summary>
        /// Copies every source entry whose key starts with the prefix, adding or overwriting. The
        /// foreach casts each key to string, so all keys in the source must be strings.
        /// </summary>
        protected void AddHashTableWildCard(Hashtable htCustomerParams, Hashtable hTable, string hWildKeyStr)
        {
            if (htCustomerParams != null)
            {
                foreach (string key in htCustomerParams.Keys)
                {
                    if (key.StartsWith(hWildKeyStr))
                    {
                        if (!hTable.ContainsKey(key))
                        {
                            hTable.Add(key, htCustomerParams[key]);
                        }
                        else
                        {
                            hTable[key] = htCustomerParams[key];
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Maps single styles only. Combined flags such as Bold|Italic (value 3) match no case and
        /// fall through to FontStyle0.
        /// </summary>
        public FontStyleNum FontStyleToNum(FontStyle FontStyle)
        {
            switch (FontStyle)
            {
                case FontStyle.Regular:
                    return FontStyleNum.FontStyle0;

                case FontStyle.Bold:
                    return FontStyleNum.FontStyle1;

                case FontStyle.Italic:
                    return FontStyleNum.FontStyle2;

                case FontStyle.Underline:
                    return FontStyleNum.FontStyle3;

                case FontStyle.Strikeout:
                    return FontStyleNum.FontStyle4;
            }
            return FontStyleNum.FontStyle0;
        }

        public RegistryKey GetRegKey()
        {
            return this.m_regKey;
        }

        /// <summary>
        /// Expects exactly one bracketed group of four numbers, such as "[10,20,30,40]" giving
        /// X=10, Y=20, W=30, H=40. The key must already be in hTableStr, because the lookup is
        /// outside the try. If parsing fails, ParseString has already shown its message box and the
        /// fields stay 0. A failed conversion is logged, and fields set before it keep their
        /// values.
        /// </summary>
        public ImageInfo GetImageInfo(string szRegHashKey)
        {
            ImageInfo info = new ImageInfo();
            string[][] parsed = ParseString(this.hTableStr[szRegHashKey].ToString(), 4);
            if (parsed != null)
            {
                try
                {
                    info.ImageOffset_X = Convert.ToInt32(parsed[0][0]);
                    info.ImageOffset_Y = Convert.ToInt32(parsed[0][1]);
                    info.ImageOffset_W = Convert.ToInt32(parsed[0][2]);
                    info.ImageOffset_H = Convert.ToInt32(parsed[0][3]);
                }
                catch (Exception exception)
                {
                    AppLogger.LogMsgErr0("Reg_Base.cs: GetImageInfo() Error: " + exception.Message);
                }
            }
            return info;
        }

        /// <summary>
        /// Layout is [text,link,x,y]; for example "[Help,'',5,6]" gives labelText "Help", a null
        /// link and offsets 5 and 6. The text or link must contain no comma, semicolon or bracket,
        /// or the count of four parts fails.
        /// </summary>
        public LinkLabelInfo GetLinkLabelInfo(string szRegHashKey)
        {
            LinkLabelInfo info = new LinkLabelInfo();
            string[][] parsed = ParseString(this.hTableStr[szRegHashKey].ToString(), 4);
            if (parsed != null)
            {
                try
                {
                    string text = parsed[0][0];
                    string urlLink = parsed[0][1];
                    info.labelOffset_X = Convert.ToInt32(parsed[0][2]);
                    info.labelOffset_Y = Convert.ToInt32(parsed[0][3]);
                    // The placeholders '' and 0 mean "none" and leave the field null, matching
                    // what SetLinkLabelInfo writes for a null field.
                    if (!(text.Equals("''") || text.Equals("0")))
                    {
                        info.labelText = text;
                    }
                    if (!(urlLink.Equals("''") || urlLink.Equals("0")))
                    {
                        info.labelUrlLink = urlLink;
                    }
                }
                catch (Exception exception)
                {
                    AppLogger.LogMsgErr0("Reg_Base.cs: GetLinkLabelInfo() Error: " + exception.Message);
                }
            }
            return info;
        }

        public bool IsValid()
        {
            return (this.m_regKey != null);
        }

        public virtual void LoadValuesFromRegistry()
        {
            this.LoadValuesFromRegistry(null);
        }

        /// <summary>
        /// Looks at every value under the key, and checks each name in order against hTableInt,
        /// hTableIntHidden and hTableStr, so a name present in more than one table only updates the
        /// first. Names found in no table are skipped unless they contain the wildcard substring
        /// (Contains, unlike the StartsWith in AddHashTableWildCard). Such names are added to
        /// hTableStr; they cannot already be there, since that branch would have matched. Each
        /// value has its own try, so one unconvertible value is logged and the rest still load.
        /// </summary>
        public virtual void LoadValuesFromRegistry(string szWildCardKey)
        {
            // GetType returns the runtime type, so the log names the derived class.
            AppLogger.LogMsgInfo5("Load Registry: " + base.GetType().Name + " szWildCardKey=" + szWildCardKey);
            string[] valueNames = this.m_regKey.GetValueNames();
            foreach (string valueName in valueNames)
            {
                try
                {
                    object value = this.m_regKey.GetValue(valueName);
                    AppLogger.LogMsgInfo5("RegKey:<" + valueName + "> RegVal:<" + value.ToString() + ">");
                    if (this.hTableInt.ContainsKey(valueName))
                    {
                        this.hTableInt[valueName] = Convert.ToInt32(value);
                        continue;
                    }
                    if (this.hTableIntHidden.ContainsKey(valueName))
                    {
                        this.hTableIntHidden[valueName] = Convert.ToInt32(value);
                        continue;
                    }
                    if (this.hTableStr.ContainsKey(valueName))
                    {
                        this.hTableStr[valueName] = value.ToString();
                        continue;
                    }
                    if ((szWildCardKey != null) && valueName.Contains(szWildCardKey))
                    {
                        this.hTableStr.Add(valueName, this.m_regKey.GetValue(valueName).ToString());
                    }
                }
                catch (Exception exception)
                {
                    AppLogger.LogMsgErr0("Reg_Base.cs: " + base.GetType().Name + " Reading Registry 'LoadValues: foreach' Failed.\r\n" + exception.ToString());
                }
            }
        }

        /// <summary>
        /// Splits on '[' and ']', then splits each piece on ';' or ','; every piece must yield
        /// exactly argsNumPerElement parts. For example, "[1,2,3,4][5;6;7;8]" with 4 gives
        /// {{1,2,3,4},{5,6,7,8}}, and "1,2,3,4" without brackets gives one group. A space between
        /// groups, as in "[1,2,3,4] [5,6,7,8]", leaves a piece that trims to empty and fails.
        /// Empty, null or miscounted input logs, shows a modal error box and returns null.
        /// </summary>
        public static string[][] ParseString(string stringToParse, int argsNumPerElement)
        {
            string[][] result = null;
            int parsedCount = 0;
            try
            {
                string[] bracketSeparators = new string[] { "[", "]" };
                string[] elements = stringToParse.Trim().Split(bracketSeparators, StringSplitOptions.RemoveEmptyEntries);
                if (elements.Length == 0)
                {
                    throw new Exception();
                }
                result = new string[elements.Length][];
                for (int i = 0; i < elements.Length; i++)
                {
                    string[] separator = new string[] { ";", "," };
                    string[] args = elements[i].Trim().Split(separator, StringSplitOptions.RemoveEmptyEntries);
                    if (args.Length != argsNumPerElement)
                    {
                        throw new Exception();
                    }
                    result[i] = new string[args.Length];
                    for (int j = 0; j < args.Length; j++)
                    {
                        result[i][j] = args[j];
                    }
                    parsedCount++;
                }
            }
            catch
            {
                string message = "Error: ParseString(): number of string arguments must be " + argsNumPerElement.ToString() + " :\n\r Input String:\n\r<" + stringToParse + ">";
                AppLogger.LogMsgErr1(message);
                MessageBox.Show(message, "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                result = null;
            }
            return result;
        }

        public static string ReadRegitryValFromFile(string szKeyToFind, StreamReader sr)
        {
            string result = null;
            int lineNum = 0;
            try
            {
                // Dropping buffered data and seeking to the start makes each call scan from the
                // beginning, so AddHashTable can call it repeatedly with one reader; the stream
                // must be seekable, otherwise the catch returns null.
                sr.DiscardBufferedData();
                sr.BaseStream.Seek(0L, SeekOrigin.Begin);
                while (!sr.EndOfStream)
                {
                    string line = sr.ReadLine();
                    lineNum++;
                    // Only lines of the form "key"="value" match; lines with an unquoted value
                    // after '=' are skipped. The first matching key wins.
                    if (((line.Length > 0) && (line[0] == '"')) && (line.IndexOf("\"=\"") != -1))
                    {
                        int index = line.IndexOf("\"=\"");
                        if (index != -1)
                        {
                            string key = line.Substring(1, index - 1);
                            if (key.Equals(szKeyToFind))
                            {
                                // For the line "Foo"="bar", the separator is found at index 4, the
                                // key is Substring(1, 3) = Foo, and Substring(7) gives bar" before
                                // the trailing quote is removed. The text is returned as written,
                                // with no unescaping.
                                string val = line.Substring((index - 1) + 4);
                                if (val[val.Length - 1] == '"')
                                {
                                    val = val.Remove(val.Length - 1);
                                }
                                result = val;
                                break;
                            }
                        }
                    }
                }
            }
            catch
            {
                return null;
            }
            return result;
        }

        /// <summary>
        /// CreateSubKey opens the key if it exists and creates it otherwise.
        /// </summary>
        protected static RegistryKey RegCreateSubKey(bool bCurrentUser, string szName)
        {
            if (bCurrentUser)
            {
                return Registry.CurrentUser.CreateSubKey(szName);
            }
            return Registry.LocalMachine.CreateSubKey(szName);
        }

        public RegistryKey RegCreateSubKey()
        {
            this.m_regKey = RegCreateSubKey(this.m_bCurrentUser, this.m_szRegPath);
            return this.m_regKey;
        }

        /// <summary>
        /// OpenSubKey returns null when the key does not exist, which IsValid then reports as
        /// false.
        /// </summary>
        protected static RegistryKey RegOpenSubKey(bool bCurrentUser, string szName, bool bWritable)
        {
            if (bCurrentUser)
            {
                return Registry.CurrentUser.OpenSubKey(szName, bWritable);
            }
            return Registry.LocalMachine.OpenSubKey(szName, bWritable);
        }

        public RegistryKey RegOpenSubKey()
        {
            this.m_regKey = RegOpenSubKey(this.m_bCurrentUser, this.m_szRegPath, this.m_IsRegistryWriteable);
            return this.m_regKey;
        }

        /// <summary>
        /// Returns (10,10,100,100) when the key is missing or the text does not parse, though a
        /// parse failure still shows ParseString's message box. For example, "[50,60,800,600]"
        /// gives X=50, Y=60, a width of 800 and a height of 600.
        /// </summary>
        public Rectangle UiGetRect(string szRegHashKey)
        {
            Rectangle rectangle = new Rectangle(10, 10, 100, 100);
            try
            {
                string[][] parsed = ParseString(this.hTableStr[szRegHashKey].ToString(), 4);
                if (parsed[0].Length == 4)
                {
                    rectangle.X = Convert.ToInt32(parsed[0][0]);
                    rectangle.Y = Convert.ToInt32(parsed[0][1]);
                    rectangle.Width = Convert.ToInt32(parsed[0][2]);
                    rectangle.Height = Convert.ToInt32(parsed[0][3]);
                }
            }
            catch
            {
            }
            return rectangle;
        }

        public Color UiGetRegRgbColor(string szRegHashKey)
        {
            // The default colour is RGB 176, 196, 222.
            Color color = Color.FromArgb(0xb0, 0xc4, 0xde);
            try
            {
                string[][] parsed = ParseString(this.hTableStr[szRegHashKey].ToString(), 3);
                if (parsed[0].Length == 3)
                {
                    // Components above 255 are capped, so "[300,10,20]" gives (255,10,20). A
                    // negative component makes Color.FromArgb throw, and the catch returns the
                    // default colour.
                    int red = Math.Min(Convert.ToInt32(parsed[0][0]), 0xff);
                    int green = Math.Min(Convert.ToInt32(parsed[0][1]), 0xff);
                    int blue = Math.Min(Convert.ToInt32(parsed[0][2]), 0xff);
                    color = Color.FromArgb(red, green, blue);
                }
            }
            catch
            {
            }
            return color;
        }

        public void UiSetRect(string szRegHashKey, Rectangle rect)
        {
            try
            {
                // Same "[X,Y,W,H]" layout that UiGetRect parses. A failed write's
                // ApplicationException is swallowed here.
                string szRegVal = "[" + rect.X.ToString() + "," + rect.Y.ToString() + "," + rect.Width.ToString() + "," + rect.Height.ToString() + "]";
                this.SetKeyValue(szRegHashKey, szRegVal);
            }
            catch
            {
            }
        }

        public void UiSetRegRgbColor(string szRegHashKey, Color rgbClor)
        {
            try
            {
                // Writes "[R,G,B]" for UiGetRegRgbColor; the alpha channel is not stored.
                string szRegVal = "[" + rgbClor.R.ToString() + "," + rgbClor.G.ToString() + "," + rgbClor.B.ToString() + "]";
                this.SetKeyValue(szRegHashKey, szRegVal);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Inverse of FontStyleToNum; an undefined number gives Regular.
        /// </summary>
        public FontStyle numToFontStyle(FontStyleNum fontStyleNum)
        {
            switch (fontStyleNum)
            {
                case FontStyleNum.FontStyle0:
                    return FontStyle.Regular;

                case FontStyleNum.FontStyle1:
                    return FontStyle.Bold;

                case FontStyleNum.FontStyle2:
                    return FontStyle.Italic;

                case FontStyleNum.FontStyle3:
                    return FontStyle.Underline;

                case FontStyleNum.FontStyle4:
                    return FontStyle.Strikeout;
            }
            return FontStyle.Regular;
        }

        /// <summary>
        /// Empty here; derived classes override one of these overloads to seed the tables before a
        /// load.
        /// </summary>
        public virtual void SetDefaultValues(StreamReader sr)
        {
        }

        public virtual void SetDefaultValues(Hashtable ht)
        {
        }

        /// <summary>
        /// Written to the registry as a string; the table keeps the number, as a load from the
        /// registry would, so the flag readers (Convert.ToBoolean) can read it back. If the write
        /// throws, nothing changes and nothing is reported.
        /// </summary>
        protected void SetKeyValue(string Key, int Value)
        {
            try
            {
                this.m_regKey.SetValue(Key, Value.ToString());
                this.hTableInt[Key] = Value;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The registry is written before the cache, so the table changes only when the write
        /// succeeds. A failure, including a null Value, is rethrown as ApplicationException
        /// carrying only the original message.
        /// </summary>
        protected void SetKeyValue(string Key, string Value)
        {
            try
            {
                this.m_regKey.SetValue(Key, Value);
                this.hTableStr[Key] = Value;
            }
            catch (Exception exception)
            {
                throw new ApplicationException(exception.Message);
            }
        }

        public void SetLinkLabelInfo(string szRegHashKey, LinkLabelInfo linkLabelInfo)
        {
            // A null field is written as '' so that GetLinkLabelInfo reads it back as null.
            string text = (linkLabelInfo.labelText != null) ? linkLabelInfo.labelText : "''";
            string urlLink = (linkLabelInfo.labelUrlLink != null) ? linkLabelInfo.labelUrlLink : "''";
            string szRegVal = "[" + text + "," + urlLink + "," + linkLabelInfo.labelOffset_X.ToString() + "," + linkLabelInfo.labelOffset_Y.ToString() + "]";
            this.SetKeyValue(szRegHashKey, szRegVal);
        }

        public void SetImageInfo(string szRegHashKey, ImageInfo imageInfo)
        {
            string x = imageInfo.ImageOffset_X.ToString();
            string y = imageInfo.ImageOffset_Y.ToString();
            string w = imageInfo.ImageOffset_W.ToString();
            string h = imageInfo.ImageOffset_H.ToString();
            // Same "[X,Y,W,H]" layout that GetImageInfo parses.
            string szRegVal = "[" + x + "," + y + "," + w + "," + h + "]";
            this.SetKeyValue(szRegHashKey, szRegVal);
        }

        /// <summary>
        /// Writes every entry of hTableInt and hTableStr, overwriting what the key holds; integers
        /// are stored as strings. hTableIntHidden is not written. No try here, so a failed write
        /// stops the loop and reaches the caller.
        /// </summary>
        public virtual void WriteDefaultValuesToRegistry()
        {
            foreach (string intKey in this.hTableInt.Keys)
            {
                this.m_regKey.SetValue(intKey, this.hTableInt[intKey].ToString());
            }
            foreach (string strKey in this.hTableStr.Keys)
            {
                this.m_regKey.SetValue(strKey, this.hTableStr[strKey].ToString());
            }
        }

        /// <summary>
        /// Position and size parsed by GetImageInfo and written by SetImageInfo.
        /// </summary>
        public class ImageInfo
        {
            public int ImageOffset_H;
            public int ImageOffset_W;
            public int ImageOffset_X;
            public int ImageOffset_Y;
        }

        /// <summary>
        /// Label text, link and position; a null text or link means "none" and is stored as ''.
        /// </summary>
        public class LinkLabelInfo
        {
            public int labelOffset_X;
            public int labelOffset_Y;
            public string labelText;
            public string labelUrlLink;
        }

        /// <summary>
        /// The order matches the mappings: 0 Regular, 1 Bold, 2 Italic, 3 Underline, 4 Strikeout.
        /// </summary>
        public enum FontStyleNum
        {
            FontStyle0,
            FontStyle1,
            FontStyle2,
            FontStyle3,
            FontStyle4
        }
    }
}
