using System;
using System.IO;
using System.Reflection;
using System.Diagnostics;
using System.Runtime.CompilerServices;
// ==================================================
namespace Tracing
{
    /// <summary>
    /// Outputs the calling method within your code
    /// </summary>
    internal class CallerInfo
    {
        #region Private fields

        private string fileName;
        private string filePath;
        private Type sourceType;
        private int lineNumber;
        private string fullMethodName;
        private MethodBase method;
        private string methodName;
        private string description;
        private string signature;
        private string returnTypeName;
        private string summaryText;
        private string typeFullName;
        private string typeName;
        private Type declaringType;

        #endregion Private fields

        #region Constructors

        [MethodImpl(MethodImplOptions.NoInlining)]
        public CallerInfo() : this(null) { }

        /// <summary>
        /// A non-null type makes Setup skip frames of that type, so the reported caller is outside
        /// it.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public CallerInfo(Type t)
        {
            this.sourceType = t;
            Setup();
        }

        #endregion Constructors

        #region Public properties

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FileName()
        {
            return fileName;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FilePath()
        {
            return filePath;
        }
        /// <summary>
        /// Gets the callers type.
        /// </summary>
        /// <value>
        /// The type.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Type SourceType()
        {
            return this.sourceType;
        }

        #endregion Public properties

        // Ensures all fields are set on initialisation
        // --------------------------------------------
        // outputs method names
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void Setup()
        {
            // reset the method base
            MethodBase used_method = null;

            // try the reflected type name first
            string userTypeName = sourceType == null ? null : sourceType.Name;
            // frame used
            StackFrame good_frame = null;
            // create stacktrace
            StackTrace st = new StackTrace(true);
            // Walks frames from innermost, skipping frames whose declaring type is ".ctor" or
            // CallerInfo, then takes the frame after the first other one when it exists.
            for (int iStackDepth = 0; iStackDepth < st.FrameCount; iStackDepth++)
            {
                // get the method used
                StackFrame sf = st.GetFrame(iStackDepth);
                used_method = sf.GetMethod();

                // c# constructor names ..
                string baseName = used_method.ReflectedType.Name;
                if (string.Compare(baseName, ".ctor") == 0 || baseName == typeof(CallerInfo).Name) continue;

                // try with the reflected type first
                if (userTypeName != null && string.Compare(baseName, userTypeName) == 0) continue;

                // take the following frame when there is one
                if (iStackDepth + 1 < st.FrameCount)
                {
                    sf = st.GetFrame(iStackDepth + 1);
                    used_method = sf.GetMethod();
                }
                good_frame = sf;
                break;
            }// for each

            // override
            if (good_frame != null)
                used_method = good_frame.GetMethod();

            // backup
            method = used_method;

            // worthwhile?..
            if (used_method != null)
            {
                // dissect the method
                string methodText = used_method.ToString();
                string retTypeName = null;
                string FQCN = methodText;
                // Method.ToString gives "ReturnType Name(args)"; the text before the first space
                // is the return type, the rest is the signature.
                int iPos = methodText.IndexOf(' ');
                if (iPos > 0)
                {
                    retTypeName = methodText.Substring(0, iPos);
                    FQCN = methodText.Substring(iPos + 1, methodText.Length - iPos - 1);
                }

                // write back
                returnTypeName = retTypeName;
                signature = FQCN;

                // find class
                declaringType = used_method.ReflectedType;

                // short name
                typeName = declaringType.Name;

                // long name
                typeFullName = declaringType.FullName;

                // method name
                methodName = used_method.Name;

                // E.g. type "A.B" and method "Run" give "A.B.Run".
                fullMethodName = (typeFullName + '.') + methodName;

                // file name line number
                if (good_frame != null)
                    lineNumber = good_frame.GetFileLineNumber();

                string FileInfo = null;
                if (good_frame != null)
                {
                    // call file path
                    filePath = good_frame.GetFileName();
                }// if

                // File name and line are only available when the frame carries debug symbols;
                // otherwise FileInfo stays null and the summary has no location.
                if (!string.IsNullOrEmpty(filePath))
                {
                    fileName = Path.GetFileName(filePath);
                    FileInfo = string.Format(@" in {0}: line {1}", fileName, lineNumber);     // "FILE: LINE"
                }// if

                // Only argument 2 appears in the format; the return type and type name are passed
                // but not printed.
                description = string.Format(@"{0} type/{2} method", retTypeName, typeFullName, signature);
                summaryText = string.Format(@"[{0}{1}]", description, FileInfo);
            }// if

        }// Setup
        // --------------------------------------------
        /// <summary>
        /// Gets the caller line number
        /// </summary>
        /// <value>
        /// The caller line number.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int LineNumber()
        {
            return lineNumber;
        }// LineNumber
        // --------------------------------------------
        /// <summary>
        /// Gets the full name of the class plus the method name.
        /// </summary>
        /// <value>
        /// The full method name.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FullMethodName()
        {
            return fullMethodName;
        }// FullMethodName
        // --------------------------------------------
        /// <summary>
        /// Gets the caller method metadata information.
        /// </summary>
        /// <value>
        /// The caller method metadata information.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public MethodBase Method()
        {
            return method;
        }// Method
        // --------------------------------------------
        /// <summary>
        /// Gets the name of the caller method.
        /// </summary>
        /// <value>
        /// The name of the caller method.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string MethodName()
        {
            return methodName;
        }// MethodName
        // --------------------------------------------
        /// <summary>
        /// Gets the description of the caller method.
        /// </summary>
        /// <value>
        /// The caller method description.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string Description()
        {
            return description;
        }// Description
        // --------------------------------------------
        /// <summary>
        /// Gets the signature of the caller method.
        /// </summary>
        /// <value>
        /// The caller method signature.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string Signature()
        {
            return signature;
        }// Signature
        // --------------------------------------------
        /// <summary>
        /// Gets the caller namespace.
        /// </summary>
        /// <value>
        /// The namespace.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string Namespace()
        {
            Type t = DeclaringType();
            if (t != (Type)null) { return t.Namespace; }// nml
            return null;
        }// Namespace
        // --------------------------------------------
        /// <summary>
        /// Gets the name of the caller method return type.
        /// </summary>
        /// <value>
        /// The name of the caller method return type.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string MemberKind()
        {
            return returnTypeName;
        }// MemberKind
        // --------------------------------------------
        /// <summary>
        /// Gets info about the caller method ready for using in a trace statement.
        /// </summary>
        /// <value>
        /// The caller method trace information.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string SummaryText()
        {
            return summaryText;
        }// SummaryText
        // --------------------------------------------
        /// <summary>
        /// Gets info about the caller method ready for using in a trace statement.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override string ToString()
        {
            return SummaryText();
        }// ToString
        // --------------------------------------------
        /// <summary>
        /// Gets the caller fully-qualified class name.
        /// </summary>
        /// <value>
        /// The caller fully qualified class name.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string TypeFullName()   // FQCN
        {
            return typeFullName;
        }// TypeFullName
        // --------------------------------------------
        /// <summary>
        /// Gets the name of the caller class.
        /// </summary>
        /// <value>
        /// The name of the caller class.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string TypeName()
        {
            return typeName;
        }// TypeName
        // --------------------------------------------
        /// <summary>
        /// Gets the class type.
        /// </summary>
        /// <value>
        /// The type of the caller class.
        /// </value>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Type DeclaringType()
        {
            return declaringType;
        }// DeclaringType
        // --------------------------------------------
    }// CallerInfo
}
