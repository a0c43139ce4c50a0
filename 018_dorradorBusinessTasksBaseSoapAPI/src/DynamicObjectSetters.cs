using System;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// The records call typed setters and get_cProp on DynamicObject, which has one setter (Prop)
    /// and cProp as its default member: these pass the calls on to them.
    /// </summary>
    internal static class DynamicObjectSetters
    {
        public static void set_sProp(this DynamicObject o, string sProperty, string value) { o.set_Prop(sProperty, value); }
        public static void set_lProp(this DynamicObject o, string sProperty, int value) { o.set_Prop(sProperty, value); }
        public static void set_bProp(this DynamicObject o, string sProperty, bool value) { o.set_Prop(sProperty, value); }
        public static void set_cProp(this DynamicObject o, string sProperty, decimal value) { o.set_Prop(sProperty, value); }
        public static void set_dtProp(this DynamicObject o, string sProperty, DateTime value) { o.set_Prop(sProperty, value); }
        public static void set_oProp(this DynamicObject o, string sProperty, object value) { o.set_Prop(sProperty, value); }
        public static decimal get_cProp(this DynamicObject o, string sProperty, decimal cDefault = 0) { return o[sProperty, cDefault]; }
    }
}
