namespace JaldaRel.Utils.Language
{
    /// <summary>
    /// The host's language, handed over as an int code; nothing here reads a particular one.
    /// </summary>
    public enum LangCodes
    {
    }
}
