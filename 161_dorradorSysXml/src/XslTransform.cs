/*
 * Wraps a compiled XSLT processor: load compiles a stylesheet from a wrapped XmlDocument's inner
 * moXml, then transform applies it to another wrapped document and returns the output as a string.
 * On an exception, each method records the exception text in parseError and returns false or an
 * empty string. A later success does not clear parseError.
 */
using System;

namespace dorrador.Sys.Xml
{
    public class XslTransform
    {
        public XmlParseError parseError;
        private System.Xml.Xsl.XslCompiledTransform moXsl;

        public XslTransform()
        {
            moXsl = new System.Xml.Xsl.XslCompiledTransform();
        }

        public bool load(dorrador.Sys.Xml.XmlDocument oXml)
        {
            try
            {
                moXsl.Load(oXml.moXml);
            }
            catch (Exception ex)
            {
                mAddError(ex);
                return false;
            }
            return true;
        }

        public string transform(dorrador.Sys.Xml.XmlDocument oXml)
        {
            System.IO.MemoryStream oStream = new System.IO.MemoryStream();
            System.IO.StreamReader oSR = null;

            try
            {
                moXsl.Transform(oXml.moXml, null, oStream);

                // Writing leaves the stream at its end, so without rewinding ReadToEnd would
                // return an empty string.
                oStream.Seek(0, System.IO.SeekOrigin.Begin);
                oSR = new System.IO.StreamReader(oStream);
                return oSR.ReadToEnd();
            }
            catch (Exception ex)
            {
                mAddError(ex);
                return string.Empty;
            }
            finally
            {
                if (oStream != null)
                {
                    oStream.Close();
                    oStream.Dispose();
                }
                if (oSR != null)
                {
                    oSR.Close();
                    oSR.Dispose();
                }
            }
        }

        private void mAddError(Exception ex)
        {
            parseError = new XmlParseError();
            parseError.reason = ex.ToString();
        }
    }
}
