/*
 * Turns pasted clipboard text into a list of candidate values for an address import.
 * CreateSuggestions cuts the text in four passes: whole fields, digit-and-symbol runs taken from
 * each field, single words, then words with punctuation and finally colons and slashes replaced by
 * spaces. Each pass appends to one list, so longer fragments come before their parts.
 * RemoveDuplicates drops repeats and keeps first occurrences.
 */
using System.Collections.Generic;
using System;

namespace dorrador.BusinessTasks.Base.BaseAddressImport
{
    public class AddressImportClipboard
    {
        private static string[] sSeperators = { "\r\n", "\r", "\n", "\t", " * ", " | " }; // Leerzeichen darf beim ersten aufteilen noch nicht dabei sein, da sonst die Namen immer wieder getrennt werden, obwohl sie zusammen gehören sollen.
        private static string[] sSeperatorsSingleWords = { " ", "\n" };
        private static string[] sUnnecessarySymbols = {"(", ")","<",">",",",";","\"","[","]","|","%","&", "\n"};
        private static string[] sSymbolsInWebsiteNotInEmail = { ":","/","\n" }; // für Webadressen, wird gebraucht, weil bei Emails : und / nicht erlaubt  sind!
        /// <summary>
        /// Characters kept when a field is reduced to a phone-number-like value; letters, dots and
        /// other signs are dropped.
        /// </summary>
        private static string sSymbolsNumbers = " +-/()*#0123456789";

        /// <summary>
        /// A null sAddress throws at the first Split; an empty or whitespace-only string yields an
        /// empty array.
        /// </summary>
        public static string[] CreateSuggestions(string sAddress)
        {
            string[] sAdresen = new string[] { };
            List<string> oAdressListe = new List<string>();
            string sHelp = "";

            // Zu Beginn anhand bestimmter Zeichen spalten

            foreach (string sSep in sSeperators)
            {
                // Every pass splits by all separators at once, so the array left after the loop
                // holds the fields of the text; the Replace below rewrites each separator to a
                // line break for the later word passes.
                sAdresen = sAddress.Split(sSeperators, StringSplitOptions.RemoveEmptyEntries);

                sAddress = sAddress.Replace(sSep, "\n");
            }

            if (sAdresen.Length != 0)
            {
                for (int i = 0; i <= sAdresen.Length - 1; i++)
                {
                    sAdresen[i].Replace(" ", "");
                    if (sAdresen[i] != "")
                    {
                        oAdressListe.Add(sAdresen[i].Trim ());

                        // add everything that is only for numbers

                        sHelp = "";

                        // Keeps only the characters of sSymbolsNumbers in their order, e.g. "Tel.
                        // 0711/12 34" gives " 0711/12 34", trimmed to "0711/12 34"; a field
                        // without digits or those signs adds nothing.
                        for (int j = 0; j <= sAdresen[i].Length - 1; j++)
                        {
                            char[] sSymbolsNumbersChar = sSymbolsNumbers.ToCharArray();

                            foreach (char cSymbol in sSymbolsNumbersChar)
                            {
                                if (sAdresen[i][j] == cSymbol)
                                {
                                    sHelp += sAdresen[i][j].ToString();
                                }
                            }
                        }

                        sHelp = sHelp.Trim();
                        if (sHelp != "")
                            oAdressListe.Add(sHelp.Trim());
                    }
                }
            }

            // spalten, die nur anhand eines Trennzeichens aufgeschnitten werden

            foreach (string sSep in sSeperatorsSingleWords)
            {
                // Splits on spaces and line breaks, so a field like "Max Muster" also adds "Max"
                // and "Muster".
                sAdresen = sAddress.Split(sSeperatorsSingleWords, StringSplitOptions.RemoveEmptyEntries);              
            }

            if (sAdresen.Length != 0)
            {
                for (int i = 0; i <= sAdresen.Length - 1; i++)
                {
                     sAdresen[i].Replace(" ", "");
                     if (sAdresen[i] != "")
                         oAdressListe.Add(sAdresen[i].Trim ());
                }
            }

            // alles das aus den Strings entfernen, was nicht gewünscht ist

            foreach (string sSymb in sUnnecessarySymbols)
            {
                // Line breaks are in this list too, so after this step the whole text is one
                // space-separated line.
                sAddress = sAddress.Replace(sSymb, " "); // wird " " eingesetzt, weil sonst zu viele Splitmöglichkeiten entstehen
            }

            // Split without RemoveEmptyEntries, so runs of spaces give empty entries that the
            // check below skips.
            sAdresen = sAddress.Split(new char[] { ' ' });

            if (sAdresen.Length != 0)
            {
                for (int i = 0; i <= sAdresen.Length - 1; i++)
                {
                    sAdresen[i].Replace(" ", "");
                    if (sAdresen[i] != "")
                        oAdressListe.Add(sAdresen[i].Trim());
                }
            }

            foreach (string sSymb in sSymbolsInWebsiteNotInEmail)
            {
                sAddress = sAddress.Replace(sSymb, " "); // wird " " eingesetzt, weil sonst zu viele Splitmöglichkeiten entstehen
            }

            sAdresen = sAddress.Split(new char[] { ' ' });

            if (sAdresen.Length != 0)
            {
                for (int i = 0; i <= sAdresen.Length - 1; i++)
                {
                    sAdresen[i].Replace(" ", "");
                    if (sAdresen[i] != "")
                        oAdressListe.Add(sAdresen[i].Trim ());
                }
            }

            // Duplikate aus der Liste entfernen

            oAdressListe = RemoveDuplicates(oAdressListe);

            return oAdressListe.ToArray();
        }

        /// <summary>
        /// Builds a new list in input order, adding an entry only if an equal one is not yet in it;
        /// comparison is ordinal and case-sensitive, and the nested scan grows quadratically with
        /// the list length.
        /// </summary>
        private static List<string> RemoveDuplicates(List<string> sList)
        {
            List<string> sListBack = new List<string>();
            bool bVorhanden = false;

            foreach (string sString in sList)
            {
                bVorhanden = false;

                foreach (string sStringG in sListBack)
                {
                    if (sString == sStringG)
                    {
                        bVorhanden = true;
                        break;
                    }
                }

                if (!bVorhanden)
                    sListBack.Add(sString);
            }

            return sListBack;
        }
    }
}
