/*
 * Maps configured handler methods to named events and calls them through reflection. Initialize
 * reads the configuration once, creates one instance of each handler type, and stores an
 * EventInvoker under a key made of the element's unique name, a separator string from StringTable
 * and the event type name. Each Dispatch method calls Initialize first, then builds its key from
 * the caller's unique name and its own event type. It returns whether a handler was found and
 * invoked. Handlers and both flags are static and shared by every caller.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using IxriLin.Comet;
using IxriLin.CustomConfig;
using Eventing2;
using bh;

namespace Dispatch2
{
    internal static class EventDispatcher
    {
        internal static Boolean Initialized = false;
        /// <summary>
        /// Lets every dispatch return false at once when the configuration produced no entries.
        /// </summary>
        internal static Boolean HasHandlers = false;
        /// <summary>
        /// Keyed by unique name, separator and event type name; the dictionary itself is also the
        /// lock object in Initialize.
        /// </summary>
        internal static Dictionary<String, EventInvoker> Handlers = new Dictionary<String, EventInvoker>();

        /// <summary>
        /// Load the event handlers from the configuration once
        /// </summary>
        internal static void Initialize()
        {
            // Configuration is read only once, under a lock; the flag is set once the handlers are
            // loaded, so no caller sees it set before they are there.
            if (Initialized)
            {
                return;
            }
            lock (Handlers)
            {
                if (Initialized)
                {
                    return;
                }
                // A missing configuration still marks the dispatcher initialized, so later calls
                // neither retry the read nor dispatch anything.
                IxriLinTargets config = IxriLinTargets.GetConfiguration();
                if (config == null)
                {
                    HasHandlers = false;
                    Initialized = true;
                    return;
                }
                foreach (EventElement element in config.Events)
                {
                    // Elements without a unique name or a handler name are skipped without
                    // logging.
                    if (!String.IsNullOrEmpty(element.UniqueName) && !String.IsNullOrEmpty(element.Handler))
                    {
                        // Type.GetType returns null for a type it cannot find, and such an element
                        // is skipped silently.
                        Type targetType = Type.GetType(element.StrongName);
                        if (targetType != null)
                        {
                            EventInvoker invoker = new EventInvoker();
                            // GetMethod looks up by name only; an overloaded handler name leaves the
                            // entry out.
                            try
                            {
                                invoker.HandlerMethod = targetType.GetMethod(element.Handler);
                            }
                            catch (AmbiguousMatchException)
                            {
                            }
                            if (invoker.HandlerMethod != null)
                            {
                                invoker.TargetType = targetType;
                                try
                                {
                                    // Activator.CreateInstance needs a public parameterless
                                    // constructor; if creating the instance fails, the entry is
                                    // left out and the strong name is logged.
                                    invoker.TargetInstance = Activator.CreateInstance(targetType);
                                    // A later element that produces the same key replaces the
                                    // earlier invoker.
                                    Handlers[element.UniqueName + StringTable.Get(8286) + element.EventType.ToString()] = invoker;
                                }
                                catch
                                {
                                    CometWorker.AddLog(element.StrongName + StringTable.Get(8292));
                                }
                            }
                        }
                    }
                }
                HasHandlers = Handlers.Count > 0;
                Initialized = true;
            }
        }

        /// <summary>
        /// Returns false when no handler is registered for this unique name and event. Otherwise it
        /// invokes the handler and returns true, even if the handler threw, because EventInvoker
        /// logs and swallows the exception.
        /// </summary>
        internal static Boolean DispatchClientConnected(ref ConnectionDetails details, ref Dictionary<String, Object> values, ref String uniqueName)
        {
            Initialize();
            if (!HasHandlers)
            {
                return false;
            }
            String key = uniqueName + StringTable.Get(8428) + EventTypes.ClientConnected.ToString();
            if (!Handlers.ContainsKey(key))
            {
                return false;
            }
            // The ref parameters are boxed into an array, and nothing in it is written back to
            // them afterwards, so a handler cannot replace the caller's references.
            Object[] args = new Object[] { details, values };
            Handlers[key].Invoke(ref args);
            return true;
        }

        internal static Boolean DispatchClientJoined(ref ConnectionDetails details, ref String clientId, ref Dictionary<String, Object> values, ref String uniqueName)
        {
            Initialize();
            if (!HasHandlers)
            {
                return false;
            }
            String key = uniqueName + StringTable.Get(8434) + EventTypes.ClientJoined.ToString();
            if (!Handlers.ContainsKey(key))
            {
                return false;
            }
            // Argument order must match the handler's parameter list: details, client id, then
            // values; MethodInfo.Invoke throws on a mismatch, and the invoker only logs it.
            Object[] args = new Object[] { details, clientId, values };
            Handlers[key].Invoke(ref args);
            return true;
        }

        internal static Boolean DispatchFirstJoint(ref ConnectionDetails details, ref String clientId, ref Dictionary<String, Object> values, ref String uniqueName)
        {
            Initialize();
            if (!HasHandlers)
            {
                return false;
            }
            String key = uniqueName + StringTable.Get(8440) + EventTypes.FirstJoint.ToString();
            if (!Handlers.ContainsKey(key))
            {
                return false;
            }
            Object[] args = new Object[] { details, clientId, values };
            Handlers[key].Invoke(ref args);
            return true;
        }

        internal static Boolean DispatchClientCreated(ref String clientId, ref String uniqueName)
        {
            Initialize();
            if (!HasHandlers)
            {
                return false;
            }
            String key = uniqueName + StringTable.Get(8446) + EventTypes.ClientCreated.ToString();
            if (!Handlers.ContainsKey(key))
            {
                return false;
            }
            // Only the client id is passed, so the handler must take exactly one parameter that
            // accepts a string.
            Object[] args = new Object[] { clientId };
            Handlers[key].Invoke(ref args);
            return true;
        }
    }
}
