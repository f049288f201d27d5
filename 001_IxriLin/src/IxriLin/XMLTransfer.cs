using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Xml.Serialization;
using Parsing;

namespace IxriLin
{
    [Serializable]
    public class XMLTransfer
    {
        public string method_name;
        public object[] parameters;

        public XMLTransfer()
        {
            this.method_name = string.Empty;
        }
    }

    /// <summary>
    /// eXecutable XML
    /// </summary>
    public static class EXTML
    {
        /// <summary>
        /// Creates a string representation of the method. This method can be send to the Comet.
        /// </summary>
        /// <param name="methodName">Server-side method name.</param>
        /// <param name="parameters">Methods's parameters.</param>
        /// <returns></returns>
        public static string Method(string methodName, params object[] parameters)
        {
            XMLTransfer xl = new XMLTransfer();
            xl.method_name = methodName;
            xl.parameters = (object[])parameters.Clone();
            StringBuilder writer;
            XmlTransferCodec.SerializeTransfer(out writer, ref xl);
            return writer.ToString();
        }

        /// <summary>
        /// Creates a string representation of the method.This method can be send to the Comet.
        /// </summary>
        /// <param name="methodName">Server-side method name.</param>
        /// <param name="parameter">Methods's parameter.</param>
        /// <returns></returns>
        public static string Method(string methodName, string parameter)
        {
            return Method(methodName, new object[] { parameter });
        }

        /// <summary>
        /// Creates a string representation of the method.This method can be send to the Comet.
        /// </summary>
        /// <param name="methodName">Server-side method name.</param>
        /// <param name="parameter">Methods's parameter.</param>
        /// <returns></returns>
        public static string Method<TK>(string methodName, List<TK> parameter)
        {
            return Method(methodName, new object[] { parameter });
        }

        /// <summary>
        /// Creates a string representation of the method.This method can be send to the Comet.
        /// </summary>
        /// <param name="methodName">Server-side method name.</param>
        /// <param name="parameter">Methods's parameter.</param>
        /// <returns></returns>
        public static string Method<TK, TV>(string methodName, Dictionary<TK, TV> parameter)
        {
            return Method(methodName, new object[] { parameter });
        }

        /// <summary>
        /// Creates a string representation of the method.This method can be send to the Comet.
        /// </summary>
        /// <param name="methodName">Server-side method name.</param>
        /// <param name="parameter">Methods's parameter.</param>
        /// <returns></returns>
        public static string Method(string methodName, Array parameter)
        {
            return Method(methodName, new object[] { parameter });
        }
    }
}
