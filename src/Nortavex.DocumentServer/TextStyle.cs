/*
 * Turns a small subset of CSS into TextStyle objects keyed by selector name. ParseCss finds each
 * selector block, starts a TextStyle from the given default font name and size, and overrides
 * fields from the declarations it recognizes. ParseDefaultCss does the same but substitutes a
 * single p rule when the CSS is null or empty.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Text.RegularExpressions;

namespace Nortavex.DocumentServer
{
    public class TextStyle
    {
        /// <summary>
        /// BackColor stays Color.Empty because neither this constructor nor ParseCss sets it.
        /// </summary>
        public TextStyle()
        {
            BulletIndent = "outside";
            TextAlign = 0;
            TextIndent = null;
            Color = Color.Black;
        }
        
        public string Name { get; set; }

        public string FontName { get; set; }

        public float FontSize { get; set; }
        
        public bool Bold { get; set; }

        public bool Italic { get; set; }

        public bool Underline { get; set; }
        
        public string BulletIndent { get; set; }
        
        /// <summary>
        /// Set by ParseCss: 1 for right, 2 for justify, and 0 for anything else, including left and
        /// center.
        /// </summary>
        public int TextAlign { get; set; }
        
        /// <summary>
        /// Null means no text-indent was given.
        /// </summary>
        public int? TextIndent { get; set; }
        
        public Color Color { get; set; }
        
        public Color BackColor { get; set; }
    }


    public static class TextStyleFactory
    {
        public const string DefaultStyleName = "p";
        
        private static long m_DefaultCssHash = 0;
        
        private static Dictionary<string, TextStyle> m_DefaultStyles = null;
        
        public static Dictionary<string, TextStyle> ParseDefaultCss(string css, string defaultFontName, float defaultFontSize)
        {
            if (String.IsNullOrEmpty(css))
            {
                // Yields one style named p with the default font; margin is not a recognized key,
                // so it changes nothing.
                css = "p{ margin: 0px;}";
            }

            return ParseCss(css, defaultFontName, defaultFontSize);
        }
        
        public static Dictionary<string, TextStyle> ParseCss(string css, string defaultFontName, float defaultFontSize)
        {
            var resultStyles = new Dictionary<string, TextStyle>();

            if (!String.IsNullOrEmpty(css))
            {
                // A name is a run of letters and digits, each run optionally after a dot, such as
                // p, .title or p.note. For h1, h2 { only h2 gets the block, and a block with
                // nothing before it is stored under the empty string.
                foreach (Match styleMatch in Regex.Matches(css, @"(?<name>(?:\.?[a-zA-Z0-9]+)*)[\s\n\r]*{(?<styles>[^}]*)}"))
                {
                    // A value matches only as letters and digits, as rgb() without spaces, or as #
                    // and six uppercase hex digits. A declaration with spaces, hyphens or quotes
                    // in its value, with lowercase hex, or with no closing semicolon is ignored.
                    var colorPattern = @"(?:(?<value>[a-zA-Z0-9]+)|(?<rgb>rgb\((?<red>[0-9]+),(?<green>[0-9]+),(?<blue>[0-9]+)\))|(?<hex>\#(?<red>[0-9A-F]{2})(?<green>[0-9A-F]{2})(?<blue>[0-9A-F]{2})))";
                    var matches = Regex.Matches(styleMatch.Groups["styles"].Value, @"[\s\n\r]*(?<key>[a-zA-Z0-9\-]+)\s*:\s*" + colorPattern + @"\s*;+[\s\n\r]*");
                    
                    var style = new TextStyle
                    {                        
                        Name = styleMatch.Groups["name"].Value,
                        FontName = defaultFontName,
                        FontSize = defaultFontSize
                    };

                    foreach (Match property in matches)
                    {
                        var key = property.Groups["key"].Value;
                        // Keys are case-sensitive, and unknown keys are ignored.
                        switch (key)
                        {
                            case "font-family":
                                style.FontName = property.Groups["value"].Value;
                                break;
                            case "font-size":
                                // All non-digit characters are removed, so "12px" gives 12 and
                                // "10.5pt" gives 105; a value with no digits keeps the default size.
                                var fontSizeDigits = Regex.Replace(property.Groups["value"].Value, "[^\\d]+", "");
                                if (fontSizeDigits.Length > 0) style.FontSize = Convert.ToSingle(fontSizeDigits);
                                break;
                            case "color":
                                if (!property.Groups["rgb"].Value.Equals(string.Empty))
                                {
                                    // Components are read as decimal numbers, so rgb(0,128,255)
                                    // gives that color; a component over 255 makes FromArgb throw.
                                    style.Color = Color.FromArgb(Convert.ToInt32(property.Groups["red"].Value), Convert.ToInt32(property.Groups["green"].Value), Convert.ToInt32(property.Groups["blue"].Value));
                                }
                                else if (!property.Groups["hex"].Value.Equals(string.Empty))
                                {
                                    // #FF8000 gives red 255, green 128, blue 0.
                                    style.Color = ColorTranslator.FromHtml(property.Groups["hex"].Value);
                                }
                                else if (!property.Groups["value"].Value.Equals(string.Empty))
                                {
									// An unknown color name does not throw here.
									style.Color = Color.FromName(property.Groups["value"].Value);
                                }                                     
                                break;
                            case "font-weight":
                                // Only the exact lowercase word sets the flag, so 700 or Bold
                                // leaves it false; the same holds for underline and italic below.
                                if (property.Groups["value"].Value == "bold") style.Bold = true;
                                break;
                            case "text-decoration":
                                if (property.Groups["value"].Value == "underline") style.Underline = true;
                                break;
                            case "font-style":
                                if (property.Groups["value"].Value == "italic") style.Italic = true;
                                break;
                            case "text-align":
                                // Lowercased first, so Right and RIGHT also give 1.
                                key = property.Groups["value"].Value.ToLower(CultureInfo.InvariantCulture);
                                switch (key)
                                {
                                    case "right":
                                        style.TextAlign = 1;
                                        break;
                                    case "justify":
                                        style.TextAlign = 2;
                                        break;
                                    default:
                                        style.TextAlign = 0;
                                        break;
                                }
                                break;
                            case "list-style-position":
                                // Stored as written, for example inside; the value is not checked.
                                style.BulletIndent = property.Groups["value"].Value;
                                break;
                            case "text-indent":
                                var textIndentDigits = Regex.Replace(property.Groups["value"].Value, "[^\\d]+", "");
                                // 20px gives 20; a digit string too long for Int32 makes Convert
                                // throw OverflowException.
                                if (textIndentDigits.Length > 0) style.TextIndent = Convert.ToInt32(textIndentDigits);
                                break;
                        }
                    }
                    // A selector that appears twice makes Add throw ArgumentException.
                    resultStyles.Add(style.Name, style);
                }
            }

            return resultStyles;
        }
    }
}
