using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;
using Binding;
using CacheManagement;
using IxriLin.Comet;

namespace Caching2
{
    /// <summary>
    /// Keeps the server objects handed to each client, the methods a client may call on them, and
    /// the client-side declaration of each object.
    /// </summary>
    internal static class ComponentRegistry
    {
        // client ids whose objects failed to dispose and are removed on the next disconnect
        internal static readonly List<string> ExcludedNames = new List<string>();
        // "objectName_methodName" -> method, read by CallDispatcher
        internal static readonly Dictionary<string, MethodBinding> MethodDescriptors = new Dictionary<string, MethodBinding>();
        private static readonly Dictionary<string, string> scripts = new Dictionary<string, string>();
        [ThreadStatic]
        private static StringBuilder currentScript;

        internal static Dictionary<string, string> ScriptCache()
        {
            return scripts;
        }

        /// <summary>
        /// Starts the declarations sent to a client being connected on this thread.
        /// </summary>
        internal static void RegisterSessionKey(string clientId)
        {
            currentScript = new StringBuilder();
        }

        internal static string CurrentScript()
        {
            return currentScript == null ? string.Empty : currentScript.ToString();
        }

        /// <summary>
        /// Stores the object for the client through CacheManager and makes its public methods
        /// callable; keepAlive gives it a sliding expiry, otherwise an absolute one.
        /// </summary>
        internal static void RegisterComponent(string name, ref object component, string clientId, bool keepAlive)
        {
            TimeSpan lifetime = TimeSpan.FromMilliseconds(CometSettings.ListenerTimeout + CometSettings.ConnectionLostTimeout);
            if (keepAlive)
                CacheManager.AddWithSlidingExpiry(clientId, name, component, lifetime);
            else
                CacheManager.AddWithAbsoluteExpiry(clientId, name, component, DateTime.Now.Add(lifetime));

            string script;
            lock (scripts)
            {
                if (!scripts.TryGetValue(name, out script))
                {
                    List<string> methodNames = new List<string>();
                    foreach (MethodInfo method in component.GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance))
                    {
                        if (method.DeclaringType == typeof(object) || method.IsSpecialName)
                            continue;
                        MethodBinding binding = new MethodBinding();
                        binding.SetTargetMethod(method);
                        foreach (ParameterInfo parameter in method.GetParameters())
                            binding.ArgumentTypes.Add(parameter.ParameterType);
                        lock (MethodDescriptors)
                            MethodDescriptors[name + "_" + method.Name] = binding;
                        methodNames.Add(method.Name);
                    }
                    script = IxriLin.JSON.Method(name, methodNames.ToArray());
                    scripts[name] = script;
                }
            }
            if (currentScript != null)
                currentScript.Append(script);
        }
    }
}
