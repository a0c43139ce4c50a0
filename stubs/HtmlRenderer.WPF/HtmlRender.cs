// Stand-in for HtmlRenderer.WPF (TheArtOfDev.HtmlRenderer.WPF.HtmlRender), which needs WPF and is
// not served: Measure lays the HTML's text out in lines of the given width, with the browser's
// default font metrics (16 px text, 1.2 line height, about half the font size per character), and
// returns the size the text takes. Block tags and <br> start new lines.
using System;
using System.Text.RegularExpressions;
using System.Web;

namespace TheArtOfDev.HtmlRenderer.WPF
{
    public static class HtmlRender
    {
        const double FontSize = 16, LineHeight = FontSize * 1.2, CharWidth = FontSize * 0.5;

        public static System.Windows.Size Measure(string html, double maxWidth = 0)
        {
            string s = Regex.Replace(html ?? "", @"<(head|style|script)\b.*?</\1\s*>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            s = Regex.Replace(s, @"<br\s*/?>|</?(p|div|tr|li|h[1-6]|table|ul|ol)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
            s = HttpUtility.HtmlDecode(Regex.Replace(s, "<[^>]*>", ""));
            double lines = 0, widest = 0;
            foreach (string line in Regex.Split(s, @"\s*\n\s*"))
            {
                double w = Regex.Replace(line, @"\s+", " ").Trim().Length * CharWidth;
                if (w == 0) continue;
                lines += maxWidth > 0 ? Math.Ceiling(w / maxWidth) : 1;
                widest = Math.Max(widest, maxWidth > 0 ? Math.Min(w, maxWidth) : w);
            }
            return new System.Windows.Size(widest, lines * LineHeight);
        }
    }
}
