/*
 * Parses a request with one case-insensitive regular expression whose pattern and group names come
 * from the string table, then walks the captured header names and values in pairs. One header,
 * selected by a table entry, is split into cookies, and every other header goes into a private
 * name/value collection. The key, origin and a version number are then read from that collection,
 * and path and host come from their own capture groups. The indexer reads and writes the same
 * collection after construction.
 */
using System.Collections.Specialized;
using System.Text.RegularExpressions;
using System.Web;
using bh;

namespace Http {

    /// <summary>
    /// Parses the headers, cookies, path and host of a WebSocket upgrade request
    /// </summary>
    internal class HttpRequest2 {

        /// <summary>
        /// Fetched once when the class is initialised and shared by every instance, so the group
        /// names the constructor reads must exist in this pattern.
        /// </summary>
        internal static string RequestPattern = StringTable.Get(22698);

        private readonly NameValueCollection m_oHeaders = new NameValueCollection();
        internal HttpCookieCollection Cookies         = new HttpCookieCollection();
        internal string               RequestHost     = string.Empty;
        internal ConnectionStatus     Version         = ConnectionStatus.None;
        internal string               WebSocketKey    = string.Empty;
        internal string               WebSocketOrigin = string.Empty;
        internal string               RequestPath     = string.Empty;
        internal int                  ContentLength;

        internal HttpRequest2(string aRequest) {
            Regex           l_oRegex  = new Regex(RequestPattern, RegexOptions.IgnoreCase);
            Match           l_oMatch  = l_oRegex.Match(aRequest);
            GroupCollection l_oGroups = l_oMatch.Groups;
            Group           l_oNames  = l_oGroups[StringTable.Get(22498)];
            // Names and values are paired by capture position, so the loop relies on the value
            // group having at least as many captures as the name group.
            Group           l_oValues = l_oGroups[StringTable.Get(22522)];

            if (l_oNames != null && l_oValues != null) {
                for (int l_iIndex = 0; l_iIndex < l_oNames.Captures.Count; l_iIndex++) {
                    // Names are lower-cased here, so later lookups through the table entries and
                    // the indexer only match lower-case keys, while values are only trimmed.
                    string l_sName  = l_oNames.Captures[l_iIndex].ToString().ToLower();
                    string l_sValue = l_oValues.Captures[l_iIndex].ToString().Trim();

                    if (l_sName == StringTable.Get(22548)) {
                        string[] l_sCookies = l_sValue.Split(new char[] { ';' });
                        foreach (string l_sCookie in l_sCookies) {
                            int l_iSeparator = l_sCookie.IndexOf('=');
                            if (l_iSeparator >= 0) {
                                // The name is the text before the first '=' with leading
                                // whitespace removed, and the value is everything after it, so "
                                // a=b=c" gives name "a" and value "b=c"; pieces with no '=' or an
                                // empty name are skipped.
                                string l_sCookieName  = l_sCookie.Remove(l_iSeparator).TrimStart(new char[0]);
                                string l_sCookieValue = l_sCookie.Substring(l_iSeparator + 1);
                                if (l_sCookieName != string.Empty)
                                    Cookies.Add(new HttpCookie(l_sCookieName, l_sCookieValue));
                            }
                        }
                    }
                    else {
                        // NameValueCollection.Add keeps every value of a repeated header, and
                        // reading the name returns them comma-joined.
                        m_oHeaders.Add(l_sName, l_sValue);
                    }
                }
            }

            // A missing header yields null here, replacing the empty-string defaults.
            WebSocketKey    = m_oHeaders[StringTable.Get(22564)];
            WebSocketOrigin = m_oHeaders[StringTable.Get(22588)];

            Group l_oPath = l_oGroups[StringTable.Get(22622)];
            Group l_oHost = l_oGroups[StringTable.Get(22634)];
            // Only the first capture is used, trimmed; with no capture the empty default stays.
            if (l_oPath != null && l_oPath.Captures.Count > 0)
                RequestPath = l_oPath.Captures[0].Value.Trim();
            if (l_oHost != null && l_oHost.Captures.Count > 0)
                RequestHost = l_oHost.Captures[0].Value.Trim();

            int l_iVersion;
            // TryParse leaves 0 for a missing or non-numeric header, so "13" gives Modern while
            // "7", absent or "x" give Legacy; the same number is stored in ContentLength.
            int.TryParse(m_oHeaders[StringTable.Get(22652)], out l_iVersion);
            ContentLength = l_iVersion;
            Version = l_iVersion < 8 ? ConnectionStatus.Legacy : ConnectionStatus.Modern;
        }

        /// <summary>
        /// Setting a name replaces all of its values; keys stored by the constructor are
        /// lower-case.
        /// </summary>
        internal string this[string aName] {
            get { return m_oHeaders[aName]; }
            set { m_oHeaders[aName] = value; }
        }
    }
}
