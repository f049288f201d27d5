// STAND-IN: the library's own string table (bh.StringTable) is hidden and not part of this repository.
// This class only returns a placeholder made from the index (the same index always gives the same
// text, two indices never the same); it never returns the hidden text. Every call site keeps calling it.
namespace bh
{
    internal static class StringTable
    {
        internal static string agj(int index)
        {
            return "hs" + index;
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
