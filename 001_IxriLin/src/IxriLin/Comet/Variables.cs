namespace IxriLin.Comet
{
    /// <summary>
    /// Request parameters and values of IxriLinHandler.
    /// </summary>
    internal static class IxriLinConstants
    {
        // the connection (sub) id a client sends; a listen request sends ACTION_LISTEN_COMET
        internal const string PARAM_REQUEST = "ixr";
        internal const string ACTION_LISTEN_COMET = "listen";
        // overrides the session id as the request's topic
        internal const string INTERNAL_KEY = "ixk";
        internal const string PYTHON_FIRST_CHAR = "[";
        internal const string INTERNAL_RECON_CHAR = "]";
        internal const string INVALID_OPERATION = "IxriLinHandler serves asynchronous requests only.";
    }

    /// <summary>
    /// Names and values used by CometWorker.
    /// </summary>
    internal static class Variables
    {
        internal const string InvokePrivateUIMethodName = "InvokePrivateUI";
        internal const string InvokeUIMethodName = "InvokeUI";
        // the thread data slot ScriptDispatcher fills with the request's session
        internal static readonly string CurrentSession = bh.StringTable.agj(23046);
        // the separator CacheManager puts between a client id and an object name
        internal static readonly string ClientObjectSeparator = bh.StringTable.agj(432);
        internal const string Connection_ClosedOrNotFound = "The client is closed or was not found.";
        internal const string Connection_NotFoundForSession = "No client was found for this session.";
        // the connection id UnregisterClient reads as "every connection of the client"
        internal static readonly string ForceExitSessionClose = bh.StringTable.agj(1584);
        internal const string CometRemoveClientMessage = "IxriLin.Close();";
        internal const string Group_KickMessage = "IxriLin.Close();";
        // the parameters ResourceManager.GetResourceURL writes, and the ResourceType names
        internal const string RequestResourceName = "group";
        internal const string RequestResourceType = "resource";
        internal const string ResourceTypeImage = "image";
        internal const string ResourceTypeAsm = "video";
        internal const string ResourceTypeStyle = "text";
        internal const string ResImage = "image/";
        internal const string ResAsm = "video/";
        internal const string ResourceCss = "text/";
        internal const string TraceRes_Image = "/image/";
        internal const string TraceRes_Asm = "/video/";
        internal const string TraceRes_Css = "/text/";
        internal const string ResourceFileError = "Resource not found.";
        internal const string ResourceCompressedError = "Compressed resource not found.";
        internal const string HeaderAcceptEncoding = "Accept-Encoding";
        internal const string HeaderGzip = "gzip";
        internal const string HeaderDeflate = "deflate";
        internal const string HeaderContent = "Content-Encoding";
        internal const string HeaderContentEncGzip = "gzip";
        internal const string HeaderContentEncOzip = "deflate";
        internal const string HeaderVaryContent = "Vary";
        internal const string HeaderVaryContentEncoding = "Accept-Encoding";
        internal const string HeaderTan = "X-IxriLin-Resource";
        internal const string HeaderTanValue = "missing";
        internal const string HeaderTanTraceRes = "X-IxriLin-Resource";
        internal const string HeaderTanTagPrefix = "IxriLin:";
    }
}
