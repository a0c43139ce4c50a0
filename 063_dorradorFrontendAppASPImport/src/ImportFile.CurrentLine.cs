namespace dorrador.FrontendApp.ASPImport
{
    public partial class ImportFile
    {
        private static string msCurrentLine { get; set; } = "";        // die aktuelle bearbeitet Zeile aus der Datei (für Fehlerprotokolierung)
    }
}
