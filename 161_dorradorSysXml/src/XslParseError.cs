/*
 * Holds a description of an error in one public reason field.
 */
namespace dorrador.Sys.Xml
{
    public class XslParseError
    {

        public string reason;

        public XslParseError()
        {
        }

    }
}
