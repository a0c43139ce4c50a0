// Stand-in for Spire.Barcode (BarcodeSettings, BarCodeGenerator, BarCodeType), a commercial library
// that is not served: only the members the SmartReport barcode field (070 BarCode2) calls.
// The image is drawn by ZXing.Net; sizes are in millimetres (Unit) at 96 dpi.
using System.Drawing;
using System.Drawing.Drawing2D;
using ZXing;

namespace Spire.Barcode
{
    public enum BarCodeType
    {
        Codabar = 0, Interleaved25 = 3, Code39 = 4, Code93 = 6, Code128 = 8, EAN8 = 9, EAN13 = 10,
        EAN128 = 11, ITF14 = 15, UPCA = 17, UPCE = 18, DataMatrix = 22, QRCode = 23, Pdf417 = 24
    }

    public class BarcodeSettings
    {
        public GraphicsUnit Unit = GraphicsUnit.Millimeter;
        public BarCodeType Type = BarCodeType.Code128;
        public string Data = "", Data2D = "";
        public float TopMargin = 5, BottomMargin = 5, LeftMargin = 5, RightMargin = 5;
        public bool ShowText = true, ShowTextOnBottom, HasBorder;
        public float BorderWidth = 1, BarHeight = 15, X = 1;
        public DashStyle BorderDashStyle = DashStyle.Solid;
        public Color BackColor = Color.White, ForeColor = Color.Black, TextColor = Color.Black, TopTextColor = Color.Black, BorderColor = Color.Black;
    }

    public class BarCodeGenerator
    {
        private readonly BarcodeSettings moSet;
        public BarCodeGenerator(BarcodeSettings oSet) { moSet = oSet; }

        private static int mlPx(float fMm) { return (int)System.Math.Round(fMm * 96 / 25.4); }

        /// <summary>
        /// GenerateImage never reads Unit, TextColor, TopTextColor or ShowTextOnBottom, so sizes
        /// are taken as millimetres whatever Unit holds and any text is drawn by ZXing's renderer,
        /// where Spire.Barcode applies these settings.
        /// </summary>
        public Image GenerateImage()
        {
            BarcodeFormat fmt;
            switch (moSet.Type)
            {
                case BarCodeType.Codabar: fmt = BarcodeFormat.CODABAR; break;
                case BarCodeType.Interleaved25: case BarCodeType.ITF14: fmt = BarcodeFormat.ITF; break;
                case BarCodeType.Code39: fmt = BarcodeFormat.CODE_39; break;
                case BarCodeType.Code93: fmt = BarcodeFormat.CODE_93; break;
                case BarCodeType.EAN8: fmt = BarcodeFormat.EAN_8; break;
                case BarCodeType.EAN13: fmt = BarcodeFormat.EAN_13; break;
                case BarCodeType.UPCA: fmt = BarcodeFormat.UPC_A; break;
                case BarCodeType.UPCE: fmt = BarcodeFormat.UPC_E; break;
                case BarCodeType.DataMatrix: fmt = BarcodeFormat.DATA_MATRIX; break;
                case BarCodeType.QRCode: fmt = BarcodeFormat.QR_CODE; break;
                case BarCodeType.Pdf417: fmt = BarcodeFormat.PDF_417; break;
                default: fmt = BarcodeFormat.CODE_128; break;
            }
            bool b2D = fmt == BarcodeFormat.QR_CODE || fmt == BarcodeFormat.DATA_MATRIX || fmt == BarcodeFormat.PDF_417;
            var writer = new BarcodeWriter
            {
                Format = fmt,
                Options = new ZXing.Common.EncodingOptions { Height = mlPx(moSet.BarHeight), Margin = 0, PureBarcode = !moSet.ShowText || b2D },
                Renderer = new ZXing.Rendering.BitmapRenderer { Foreground = moSet.ForeColor, Background = moSet.BackColor }
            };
            Bitmap code = writer.Write(b2D && moSet.Data2D != "" ? moSet.Data2D : moSet.Data);
            int lScale = System.Math.Max(1, mlPx(moSet.X));
            int l = mlPx(moSet.LeftMargin), t = mlPx(moSet.TopMargin);
            var img = new Bitmap(code.Width * lScale + l + mlPx(moSet.RightMargin), code.Height + t + mlPx(moSet.BottomMargin));
            using (Graphics g = Graphics.FromImage(img))
            {
                g.Clear(moSet.BackColor);
                g.InterpolationMode = InterpolationMode.NearestNeighbor;
                g.DrawImage(code, l, t, code.Width * lScale, code.Height);
                if (moSet.HasBorder)
                    using (var pen = new Pen(moSet.BorderColor, moSet.BorderWidth) { DashStyle = moSet.BorderDashStyle })
                        g.DrawRectangle(pen, 0, 0, img.Width - 1, img.Height - 1);
            }
            code.Dispose();
            return img;
        }
    }
}
