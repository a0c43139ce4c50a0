namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>The value a DefaultVariantValue element shows (its property ValueType); 0 shows nothing.</summary>
    public enum eDefaultVariantValueElementValueType
    {
        Price = 1,
        Desc = 2
    }
}
