/*
 * Holds a language's descriptive fields and a string table keyed by string, empty by default.
 */
using System.Collections.Generic;

namespace BrivaLix
{
    public class LanguageInfo
    {
        public string Shortcut;
        public string Name;
        public string LocalName;
        public string Author;
        public string Contact;
        public string Web;
        public Dictionary<string, string> StringTable = new Dictionary<string, string>();
    }
}
