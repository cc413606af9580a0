// Stand-in for DevExpress.XtraRichEdit (DevExpress WinForms): the rich text editor and its HTML text.
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace DevExpress.XtraRichEdit
{
    public class RichEditControl : RichTextBox
    {
        public string HtmlText
        {
            get => "<html><body>" + string.Join("<br>", Lines.Select(WebUtility.HtmlEncode)) + "</body></html>";
            set => Text = WebUtility.HtmlDecode(Regex.Replace(Regex.Replace(value ?? "", @"<br\s*/?>|</p>", "\n", RegexOptions.IgnoreCase), "<[^>]*>", "")).Trim('\n');
        }
    }
}
