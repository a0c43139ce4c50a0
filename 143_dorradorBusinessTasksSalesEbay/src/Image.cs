/*
 * Holds one image reference (document id, image name, gallery type and an upload flag) and turns
 * it into a flat XML fragment and back. gsXml writes the elements that gbInit later reads. gbInit
 * also accepts a second set of element names when the first ones give 0 or an empty name.
 */
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	//Image not PictoGraph, so we don't need X and Y (s. Sys.Pos.Image)
	public class Image
	{
        private int mlDocumentId;
        public int lDocumentId
        {
            get { return mlDocumentId;  }
            set { mlDocumentId = value; }
        }

        private string msImageName;
        public string sImageName
        {
            get { return msImageName;  }
            set { msImageName = value; }
        }

        private int mlGalleryType;
        public int lGalleryType
        {
            get { return mlGalleryType;  }
            set { mlGalleryType = value; }
        }

        private bool mbUpload; //If ambiguous, then Upload Pictogr. or use Pictogr. URL
        public bool bUpload
        {
            get { return mbUpload;  }
            set { mbUpload = value; }
        }

        public string gsXml()
        {
            FastString sbXml = new FastString();
            // The flag goes through glCInt and then gsCStr, so Upload holds an integer's text
            // rather than the bool's own text. mbGetXmlText in gbInit must be able to read that
            // form back.
            sbXml.bAppend(ToolFunctions.msGetXmlElement("Upload", DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(bUpload))));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("DocumentID", lDocumentId.ToString()));
            sbXml.bAppend(ToolFunctions.msGetXmlElement("GalleryType", lGalleryType.ToString()));
            // Only the name uses the CDATA helper; the three numeric fields use plain elements.
            sbXml.bAppend(ToolFunctions.msGetCDataXmlElement("ImageName", sImageName));
            return sbXml.sString;
        }

        public bool gbInit(XmlNode oNode)
        {
            bUpload = ToolFunctions.mbGetXmlText(oNode, "Upload");
			lDocumentId = ToolFunctions.mlGetXmlText(oNode, "DocumentID");
            lGalleryType = ToolFunctions.mlGetXmlText(oNode, "GalleryType");
            sImageName = ToolFunctions.msGetXmlText(oNode, "ImageName");

            // A DocumentID of 0 counts as missing, so the "ID" element is tried next. A real id of
            // 0 is therefore replaced whenever an "ID" element is present.
            if (lDocumentId == 0) lDocumentId = ToolFunctions.mlGetXmlText(oNode, "ID"); //s. EbayAuc_Edit.aspx
            // A null or empty name falls back to the "Image" element in the same way.
            if (string.IsNullOrEmpty(sImageName)) sImageName = ToolFunctions.msGetXmlText(oNode, "Image"); //s. EbayAuc_Edit.aspx

            // Always true, so a caller cannot tell from the result that elements were missing.
            return true;
        }
	}
}
