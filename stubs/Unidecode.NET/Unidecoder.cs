// Stand-in for the Unidecode.NET package, which no registry here serves: only the member that
// 005's CharactersetDowngrader calls. It hands the work on to the served Diacritics package
// (AnyAscii, the other served transliterator, is built for .NET Core only and does not load on net48).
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

            var result = new StringBuilder();
            foreach (char a in c.ToString().RemoveDiacritics())
            {
                if (a < 0x80)
                {
                    result.Append(a);
                }
            }

            return result.ToString();
        }
    }
}
