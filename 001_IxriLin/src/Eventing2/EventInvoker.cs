/*
 * Invokes the resolved handler method on its instance through reflection and logs any exception
 * instead of passing it back to the dispatcher.
 */
using System;
using System.Reflection;
using IxriLin.Comet;
using bh;

namespace Eventing2
{
    internal class EventInvoker
    {
        internal MethodInfo HandlerMethod;
        internal Type TargetType;
        internal Object TargetInstance;

        /// <summary>
        /// Invoke the configured handler
        /// </summary>
        internal void Invoke(ref Object[] args)
        {
            try
            {
                // Exceptions from the handler arrive wrapped in TargetInvocationException, so
                // e.Message is the wrapper's message.
                HandlerMethod.Invoke(TargetInstance, args);
            }
            catch (Exception e)
            {
                CometWorker.AddLog(StringTable.Get(8186) + HandlerMethod.Name + StringTable.Get(8266) + e.Message);
            }
        }
    }
}
