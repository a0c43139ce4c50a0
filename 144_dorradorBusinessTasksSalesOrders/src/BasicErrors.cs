namespace dorrador.Sys.Errors
{
    /// <summary>
    /// Error numbers of oErrors.bAdd for errors whose text is the whole (long) description.
    /// </summary>
    public enum enBasicErrors
    {
        ErrorLongDescription = 1
    }
}
