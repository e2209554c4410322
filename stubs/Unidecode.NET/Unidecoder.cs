// Stand-in for the Unidecode.NET package, which no registry here serves: only the member that
// 005's CharactersetDowngrader calls. Letters go to the served Diacritics package (AnyAscii, the
// other served transliterator, is built for .NET Core only and does not load on net48); what it
// leaves is tried by Unicode compatibility decomposition, then by a few punctuation marks.
using System.Text;
using Diacritics.Extensions;

namespace Unidecode.NET
{
    public static class Unidecoder
    {
        /// <summary>Transliterates one character to ASCII; what has no ASCII form is dropped.</summary>
        public static string Unidecode(this char c)
        {
            if (c < 0x80)
            {
                return c.ToString();
            }

            string text = c.ToString().RemoveDiacritics();
            if (!IsAscii(text) && char.IsUpper(c))
            {
                text = char.ToLowerInvariant(c).ToString().RemoveDiacritics().ToUpperInvariant();
            }
            if (!IsAscii(text))
            {
                text = c.ToString().Normalize(NormalizationForm.FormKD);
            }
            if (!IsAscii(text))
            {
                text = Punctuation(c);
            }

            var result = new StringBuilder();
            foreach (char a in text)
            {
                if (a < 0x80)
                {
                    result.Append(a);
                }
            }

            return result.ToString();
        }

        private static bool IsAscii(string text)
        {
            foreach (char a in text)
            {
                if (a >= 0x80)
                {
                    return false;
                }
            }

            return text.Length > 0;
        }

        private static string Punctuation(char c)
        {
            switch (c)
            {
                case '\u2018': case '\u2019': case '\u201A': case '\u201B': case '\u2032':
                    return "'";
                case '\u201C': case '\u201D': case '\u201E': case '\u201F': case '\u2033':
                    return "\"";
                case '\u00AB':
                    return "<<";
                case '\u00BB':
                    return ">>";
                case '\u2010': case '\u2011': case '\u2012': case '\u2013': case '\u2014': case '\u2015': case '\u2212':
                    return "-";
                case '\u20AC':
                    return "EUR";
                default:
                    return string.Empty;
            }
        }
    }
}
