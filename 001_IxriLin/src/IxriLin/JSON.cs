using System;
using System.Web;
using System.Text;
using System.Reflection;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Globalization;
// ==================================================
namespace IxriLin
{
    /// <summary>
    /// Serialises .NET values to JSON text and builds client script calls of the form
    /// name.aj(args); from them.
    /// </summary>
    public static class JSON
    {
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Tidy(string parameter)
        {
            // Backslashes go first so the quote and line break escapes are not doubled; base64
            // transfers take the same escapes.
            return parameter
                .Replace("\\", @"\\")
                .Replace("\n", @"\n")
                .Replace("\r", @"\r")
                .Replace("\"", @"\""");
        }// Tidy
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ArrayTo(Array parameter)
        {
            // get our buffer working
            StringBuilder sb = new StringBuilder();

            // Output is always bracketed, so an empty array gives "[]".
            sb.Append("[");

            // loop through each object in the array
            bool first = true;
            // Primitive numeric and bool arrays are written bare in invariant form, skipping
            // per-element type dispatch; bool elements come out lowercase.
            bool stringless = false;
            // quicker char parses
            Type tt = parameter.GetType(); if (tt == typeof(byte[]) || tt == typeof(bool[]) || tt == typeof(int[])
                || tt == typeof(double[]) || tt == typeof(decimal[]) || tt == typeof(float[]) || tt == typeof(long[]))
            {
                // dont include them in quotes because we know its an un-stringie
                stringless = true;
            }
            // Null elements become the literal null; other elements of non-primitive arrays go
            // through ValueToJson.
            foreach (object obj in parameter)
            {
                // add commas where needed
                if (!first)
                    sb.Append(",");
                else first = false;
                // prepare the object individually
                if (obj == null)
                    sb.Append("null");
                else if (!stringless)
                    sb.Append(ValueToJson(obj));
                else sb.Append(Convert.ToString(obj, CultureInfo.InvariantCulture).ToLower().Replace("\"", "\\\"\\\""));
            }// each
            // seal our buffer
            sb.Append("]");

            // brilliant
            return sb.ToString();
        }// ArrayTo
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string DateTo(DateTime dt)
        {
            // Builds a script Date constructor rather than a JSON string; month is zero-based, so
            // 2024-03-05 10:20:30.400 becomes new Date(2024,2,5,10,20,30,400).
            string r = "new Date("; r += dt.Year.ToString(); r += ",";
            r += (dt.Month - 1).ToString(); r += ",";
            r += dt.Day.ToString(); r += ",";
            r += dt.Hour.ToString(); r += ",";
            r += dt.Minute.ToString(); r += ",";
            r += dt.Second.ToString(); r += ",";
            r += dt.Millisecond.ToString();
            r += ")";
            return r;
        }// DateTo
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static string ValueToJson(object o)
        {
            // buffer
            String val;

            // type of parameter
            Type t = o.GetType();

            // throw exception if enum
            if (t.IsEnum) throw new Exception("JSON does not support Enum parsing by default");

            // numbers
            bool isNumber = (t == typeof(double) || t == typeof(byte) || t == typeof(int)
                || t == typeof(decimal) || t == typeof(long) || t == typeof(short)
                || t == typeof(float));

            // generics
            if (t.IsGenericType)
            {
                // generic
                val = GenericToJson(t, o);
            }

            // parse strings
            else if (t == typeof(string))
            {
                // string
                val = "\"" + JSON.Tidy(o.ToString()) + "\"";
            }

            // parse int
            else if (isNumber)
            {
                // int
                val = Convert.ToString(o, CultureInfo.InvariantCulture).Replace("False", "false");
            }

            // parse dates
            else if (t == typeof(DateTime))
            {
                // pretty simple
                val = DateTo((DateTime)o);
            }

            // boolean
            else if (t == typeof(bool))
            {
                // make it not look like shit
                val = o.ToString().ToLower();
            }

            // array
            else if (t.IsArray)
            {
                // array: a member's array is written as the literal alone, so it stays a value
                // inside the object.
                val = ArrayTo((Array)o);
            }

            // CLSID
            else if (t == typeof(Guid))
            {
                // convert the clsid to a string
                val = "\"" + o.ToString() + "\"";
            }

            // class
            else
                val = ClassTo(o);


            // stringie
            return val;
        }
        // --------------------------------------------
        // parse a class, using the current instance of the object it was set to within the main page
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string ClassTo(object parameter)
        {
            // A null argument gives the literal null; the braces are only built for a non-null
            // object.
            if (parameter == null)
                return "null";

            // parsing a class
            StringBuilder sb = new StringBuilder();
            sb.Append("{");

            // get information about the object
            Type ti = parameter.GetType();
            // Generic objects are handed off entirely and the "{" already in the buffer is
            // dropped.
            if (ti.IsGenericType)
            {
                return JSON.GenericToJson(ti, parameter);
            }
            // Only public instance properties are read, then public fields; the order follows what
            // reflection returns.
            PropertyInfo[] ps = ti.GetProperties();
            // add the properties
            bool first = true; string atts = string.Empty;
            // loop through the properties and add them
            foreach (PropertyInfo pi in ps)
            {
                // var
                object obj = null;
                // vars it (because people set them and then they dont)
                try { obj = pi.GetValue(parameter, null); }
                catch (Exception) { }
                // go for it
                if (obj != null || pi.PropertyType.IsGenericType)
                {
                    // output the comma
                    if (!first) sb.Append(",");
                    else first = false;
                    // what home did we get
                    if (!pi.PropertyType.IsGenericType)
                    {
                        // Member names are written without escaping.
                        sb.Append("\"" + pi.Name + "\":");
                        sb.Append(ValueToJson(obj));
                    }
                    else
                    {
                        // Generic members are included even when null, because GenericToJson gives
                        // "[]" or "{}" for a null value.
                        atts = JSON.GenericToJson(pi.PropertyType, obj);
                        if (atts != string.Empty)
                        {
                            // An empty result (e.g. a cookie type) skips the member and takes
                            // back the comma written for it, or resets first if none was.
                            sb.Append("\"" + pi.Name + "\":" + atts);
                        }
                        else if (sb.Length > 1) sb.Length--;
                        else first = true;
                    }
                }
            }// foreach

            // add the fields
            FieldInfo[] fs = ti.GetFields();
            // loop through the fields and add them
            foreach (FieldInfo fi in fs)
            {
                // var
                object obj = null;
                // vars it (because people set them and then they dont)
                try { obj = fi.GetValue(parameter); }
                catch (Exception) { }
                // go for it
                if (obj != null || fi.FieldType.IsGenericType)
                {
                    // output the comma
                    if (!first) sb.Append(",");
                    else first = false;
                    // Fields follow the same rules as properties; the shared first flag keeps
                    // commas right across both loops.
                    if (!fi.FieldType.IsGenericType)
                    {
                        sb.Append("\"" + fi.Name + "\":");
                        sb.Append(ValueToJson(obj));
                    }
                    else
                    {
                        atts = JSON.GenericToJson(fi.FieldType, obj);
                        if (atts != string.Empty)
                        {
                            sb.Append("\"" + fi.Name + "\":" + atts);
                        }
                        else if (sb.Length > 1) sb.Length--;
                        else first = true;
                    }
                }
            }// foreach
            // swell
            sb.Append("}");

            return sb.ToString();
        }// ClassTo
         // --------------------------------------------
         // generics
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static string GenericToJson(Type c, object o)
        {
            // couldnt see one
            if (c == null)
                return string.Empty;
            // safety
            if (c.FullName == null)
                return string.Empty;

            // cookies
            if (c.FullName.Contains("HttpCookie"))
                return string.Empty;

            // a nullable member is written as its value, or null
            if (Nullable.GetUnderlyingType(c) != null)
                return o == null ? "null" : ValueToJson(o);

            // buffer
            string val = string.Empty;

            // generic info
            Type[] g = c.GetGenericArguments();

            // deal with it
            if (o != null)
            {
                // object type
                Type type = o.GetType();
                // dictionary / list
                if (g.Length == 1)
                {
                    // list
                    MethodInfo t = type.GetMethod("ToArray");
                    // One type argument is treated as a list: anything with a ToArray method is
                    // serialised as an array, otherwise it becomes "{}".
                    if (t != null)
                    {
                        object o2 = t.Invoke(o, null);
                        val += JSON.ArrayTo((Array)o2);
                    }
                    else
                        val = "{}";
                }
                else
                {
                    // dictionary
                    val += "{";
                    // Two or more type arguments are treated as a dictionary, read through its
                    // Keys and Values collections.
                    PropertyInfo pKeys = type.GetProperty("Keys");
                    PropertyInfo pV = type.GetProperty("Values");
                    if (pKeys != null && pV != null)
                    {
                        // extract keys and values
                        object akeys = pKeys.GetValue(o, null); object avals = pV.GetValue(o, null);
                        // Keys and values are copied into typed arrays of the first and second
                        // type arguments and are paired by index, so both collections must
                        // enumerate in matching order.
                        int iCount = (int)akeys.GetType().GetProperty("Count").GetValue(akeys, null);
                        Array ak = Array.CreateInstance(g[0], iCount); akeys.GetType().GetMethod("CopyTo").Invoke(akeys, new object[] { ak, 0 });
                        iCount = (int)avals.GetType().GetProperty("Count").GetValue(avals, null);
                        Array av = Array.CreateInstance(g[1], iCount); avals.GetType().GetMethod("CopyTo").Invoke(avals, new object[] { av, 0 });
                        // loop through keys & values and add them as PAIRS
                        for (int i = 0; i < ak.Length; i++)
                        {
                            if (i != 0) val += ",";
                            // Keys are escaped like string values; a null value is written as null.
                            val += "\"" + JSON.Tidy(ak.GetValue(i).ToString()) + "\":" + (av.GetValue(i) == null ? "null" : ValueToJson(av.GetValue(i)));
                        }
                        val += "}";
                    }
                    else
                        val = "{}";
                }
            }
            else
            {
                // setup base
                if (g.Length == 1)
                    val = "[]";
                else val = "{}";
            }

            // send back
            return val;
        }// GenericToJson
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Method(string methodName, params object[] parameters)
        {
            // Builds a client call such as name.aj(1,"a"); each argument is serialised with
            // ValueToJson, so a null argument throws there.
            string sbuffer = methodName + ".aj(";
            bool first = true;
            foreach (object o in parameters)
            {
                // add comma
                if (!first) sbuffer += ",";
                else first = false;
                sbuffer += ValueToJson(o);
            }// foreach
            sbuffer += ");";
            // all frickin done
            return sbuffer;
        }// Method
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Method(ref string control, ref string methodName, params object[] parameters)
        {
            // string buffer
            String sbuffer = methodName + ".aj(";

            // check for null params
            if (parameters == null)
                return sbuffer + ");";

            // lets roll, first loop through all the parameters
            bool first = true;
            // Arguments implementing IVISUALJSON supply their own text; a null entry throws on
            // GetType, though a null array returns "name.aj();".
            foreach (object o in parameters)
            {
                // add comma
                if (!first) sbuffer += ",";
                else first = false;
                // check for visual json
                if (o.GetType().GetInterface("IVISUALJSON") == typeof(IVISUALJSON))
                    sbuffer += ((IVISUALJSON)o).json();
                // check for json object
                else
                    sbuffer += ValueToJson(o);
            }// foreach
            sbuffer += ");";

            return sbuffer;
        }// Method
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Method(string methodName, string parameter)
        {
            // These overloads wrap the single argument so it is not expanded as the params array.
            return Method(methodName, new object[1] { parameter });
        }// Method
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Method<TK>(string methodName, List<TK> parameter)
        {
            return Method(methodName, new object[1] { parameter });
        }// Method
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Method<TK, TV>(string methodName, Dictionary<TK, TV> parameter)
        {
            return Method(methodName, new object[1] { parameter });
        }// Method
        // --------------------------------------------
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Method(string methodName, Array parameter)
        {
            return Method(methodName, new object[1] { parameter });
        }// Method
        // --------------------------------------------
    }// JSON
}
