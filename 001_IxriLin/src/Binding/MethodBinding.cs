/*
 * Holds the argument types and the reflected target method of one binding; a new instance starts
 * with an empty type list and no method.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace Binding
{
    internal class MethodBinding
    {
        public List<Type> ArgumentTypes;
        public MethodInfo TargetMethod;

        public MethodBinding()
        {
            ArgumentTypes = new List<Type>();
            TargetMethod = null;
        }

        public void SetTargetMethod(MethodInfo method)
        {
            TargetMethod = method;
        }
    }
}
