/*
 * Groups a module name, a code buffer and a control type; the copy constructor shares the same
 * StringBuilder, so text appended through either object shows in both.
 */
using System;
using System.Text;

namespace IxriLin.Internal
{
    public class ModuleDefiner
    {
        public String ModuleName;
        public StringBuilder Code;
        public Type ControlType;

        public ModuleDefiner(Type controlType)
        {
            ModuleName = String.Empty;
            Code = new StringBuilder();
            ControlType = controlType;
        }

        public ModuleDefiner(ModuleDefiner mf)
        {
            Code = mf.Code;
            ModuleName = mf.ModuleName;
            ControlType = mf.ControlType;
        }
    }
}
