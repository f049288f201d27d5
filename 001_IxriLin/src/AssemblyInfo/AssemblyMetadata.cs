/*
 * Reads the product name, GUID, company and title attributes of one assembly, caching each in its
 * own field. An empty string marks a value as not loaded yet. When the attribute is missing, the
 * lookup throws and is swallowed, so the field stays empty and each later call tries the lookup
 * again. The fields are internal and writable, so a caller can pre-set a value, and the getter
 * then returns it without reading the assembly.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
// ==================================================
namespace AssemblyInfo
{
    internal class AssemblyMetadata
    {
        // data
        private readonly Assembly assembly;

        /// <summary>
        /// Each of these four holds a cached result; String.Empty means the value has not been
        /// loaded yet.
        /// </summary>
        internal String Product = String.Empty;
        internal String Guid = String.Empty;
        internal String Company = String.Empty;
        internal String Title = String.Empty;
        // --------------------------------------------
        // .ctor
        [MethodImpl(MethodImplOptions.NoInlining)]
        public AssemblyMetadata(Assembly asm) { this.assembly = asm; }
        // --------------------------------------------
        // name of product
        [MethodImpl(MethodImplOptions.NoInlining)]
        public String GetProduct()
        {
            if (Product == String.Empty)
            {
                // With no such attribute the returned array is empty and indexing [0] throws,
                // which the empty catch absorbs; if the attribute holds null, the field becomes
                // null, which differs from String.Empty, so later calls return null without a new
                // lookup.
                try { Product = ((AssemblyProductAttribute)assembly.GetCustomAttributes(typeof(AssemblyProductAttribute), true)[0]).Product; }
                catch (Exception) { }
            }// if
            return Product;
        }// GetProduct
        // --------------------------------------------
        // security guid
        [MethodImpl(MethodImplOptions.NoInlining)]
        public String GetGuid()
        {
            if (Guid == String.Empty)
            {
                // GuidAttribute.Value is the text exactly as it was written in the attribute; it
                // is not parsed into a System.Guid.
                try { Guid = ((GuidAttribute)assembly.GetCustomAttributes(typeof(GuidAttribute), true)[0]).Value; }
                catch (Exception) { }
            }// if
            return Guid;
        }// GetGuid
        // --------------------------------------------
        // author of product
        [MethodImpl(MethodImplOptions.NoInlining)]
        public String GetCompany()
        {
            if (Company == String.Empty)
            {
                // Same fallback as the other getters: a missing attribute makes attributes[0]
                // throw, and Company stays empty.
                try
                {
                    // fetch custom attributes provided for AssemblyCompanyAttribute class
                    object[] attributes = assembly.GetCustomAttributes(typeof(AssemblyCompanyAttribute), true);
                    // pick only first company name as there must be only one
                    Company = ((AssemblyCompanyAttribute)attributes[0]).Company;
                }
                catch (Exception) { }
            }// if
            return Company;
        }// GetCompany
        // --------------------------------------------
        // title of product
        [MethodImpl(MethodImplOptions.NoInlining)]
        public String GetTitle()
        {
            if (Title == String.Empty)
            {
                // The second argument, true, also searches inherited attributes, as in the other
                // three lookups.
                try { Title = ((AssemblyTitleAttribute)assembly.GetCustomAttributes(typeof(AssemblyTitleAttribute), true)[0]).Title; }
                catch (Exception) { }
            }// if
            return Title;
        }// GetTitle
        // --------------------------------------------
    }// AssemblyMetadata
}
