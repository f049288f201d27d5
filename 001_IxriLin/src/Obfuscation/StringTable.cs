// STAND-IN: the library's own string table (bh.StringTable) is hidden and not part of this repository.
// This class only returns a placeholder made from the index (the same index always gives the same
// text, two indices never the same); it never returns the hidden text. Every call site keeps calling it.
// The placeholder is written in private-use characters (a mark, then one character for each digit of the
// index), so that no placeholder matches ordinary text that passes through the library.
namespace bh
{
    using System.Text;

    internal static class StringTable
    {
        internal static string agj(int index)
        {
            StringBuilder placeholder = new StringBuilder("\uE000");
            foreach (char digit in index.ToString())
                placeholder.Append((char)(0xE010 + digit - '0'));
            return placeholder.ToString();
        }

        internal static string Get(int index)
        {
            return agj(index);
        }
    }
}

// STAND-IN: the obfuscator's start-up hook; it does nothing.
namespace bi
{
    internal static class Bootstrap
    {
        internal static void aiq()
        {
        }
    }
}
