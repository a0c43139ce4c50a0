/*
 * Writes each Exchange Web Services trace message to its own text file under Log\ExchangeLog in
 * the application's base directory. It also defines numeric codes for the entities this add-on
 * handles.
 */
using System;
using System.Windows.Forms;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.General;
using dorrador.Sys.Main;

using Microsoft.Exchange.WebServices.Data;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    public class TextFileTraceListener : ITraceListener
    {
        public void Trace(string traceType, string traceMessage)
        {
            CreateXMLTextFile(traceType, traceMessage);
        }
        private void CreateXMLTextFile(string fileName, string traceContent)
        {
            try
            {
                string sPath = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, @"Log\ExchangeLog");
                if (!System.IO.Directory.Exists(sPath)) System.IO.Directory.CreateDirectory(sPath);
                // The file name is the trace type followed by the current tick count and .txt, so
                // an EwsRequest trace gives EwsRequest, then the ticks, then .txt.
                System.IO.File.WriteAllText(sPath + @"\" + fileName + DateTime.Now.Ticks + ".txt", traceContent);
            }
            catch (System.IO.IOException ex)
            {
                // Only IOException is caught and printed to the console; any other failure leaves
                // Trace as an exception.
                System.Console.WriteLine(ex.Message);
            }
        }
    }
    //  Daten dieses Addon
    public enum wfEnumEntities
    {
        Addresses = 1000,
        Contacts = 1050,
        Tasks = 6600,
    }
}
