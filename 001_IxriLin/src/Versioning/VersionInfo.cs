/*
 * Holds one fixed release date in a static field.
 */
using System;

namespace Versioning
{
    internal class VersionInfo
    {
        internal static DateTime ReleaseDate = new DateTime(2014, 5, 5);
    }
}
