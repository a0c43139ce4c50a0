/*
 * Manages an online help system kept in database tables: topics form a tree ordered by TopicIndex,
 * each topic has per-language descriptions, texts with versioned content, attached documents and
 * window-name mappings. Editing methods create topics and texts, swap sort indexes, attach
 * documents, release text versions and precompute the DirectCallName and CompleteTree columns;
 * gsGetTopicTreeXML and gsGetSearchResults read those columns, so they show tree changes only
 * after the precompute methods have run. Display methods load a topic's current text versions,
 * expand the $Img, $Symbol, $Link, $ExtLink and $Text placeholders into HTML, drop content
 * excluded by edition rules and fall back through alternative languages. Search results, the topic
 * tree XML and the start page come from the same tables. A last group sends the same requests to a
 * remote help web service. A static alternative-language map is shared by all callers and rebuilt
 * when a per-client value says it has not been loaded.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Linq;
using System.Net;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Document;
using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspHelpTools
{
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    /// <summary>
    /// Hilfsklasse für Online-Hilfe und Online-Hilfe mit direkten Helpaufruf
    /// </summary>
    public class HelpTools
    {
        /// <summary>
        /// Maps a language ID to its alternative language ID, filled from
        /// tdHelpAlternativeLanguages by mLoadDictionaryAlternativeLanguages. Being static, one
        /// instance is shared by every client and request in the process; the loader replaces the
        /// whole reference with a newly built dictionary rather than editing entries in place.
        /// </summary>
        private static Dictionary<string, string> moDictionaryAlternativeLanguges;
        /// <summary>
        /// Version string sent as the second argument of every web service call in this class,
        /// right after the service key.
        /// </summary>
        public const string gsVersion = "5.0.1";
        /// <summary>
        /// Service key passed as the first argument of every web service call at the end of this
        /// class; none of the local database methods read it.
        /// </summary>
        private const string msKey = "YOUR_ONLINEHELP_SERVICE_KEY";

        /// <summary>
        /// Funktion setzt den TopicIndex bei einem Topic auf den korrekten Index
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <returns></returns>
        public static bool gbRecreateTopicIndex(ClientInfo oClientInfo, int lTopicID)
        {
            // Renumbers the TopicIndex of every direct child of lTopicID so that the siblings get
            // distinct, consecutive values in their present order. The move methods call this
            // first, so swapping two neighbours' indexes always changes their order even when
            // indexes were duplicated or had gaps. ISNULL makes children with a NULL parent count
            // as children of 0, so passing 0 renumbers the root level.
            string tsFilter = "ISNULL(ParentTopic,0)=" + lTopicID.ToString();
            // Rows come back ordered by TopicIndex, so each row's position in the recordset
            // becomes its new index and the existing relative order is kept.
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "TopicID", "tdHelpTopics", tsFilter, "", "TopicIndex");
            while (oFrs.EOF == false)
            {
                // One UPDATE per child: for three children with indexes 5, 5 and 9, the rows are
                // written with the positions the recordset reports for the first, second and third
                // row, removing both the duplicate and the gap.
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopics", "TopicIndex=" + oFrs.AbsolutePosition.ToString(), "TopicID=" + oFrs[0].lValue.ToString());
                oFrs.MoveNext();
            }
            // Returns true whenever the loop completes; the results of the individual updates are
            // not inspected.
            return true;
        }
        /// <summary>
        /// Verschiebt Topic nach unten
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <returns></returns>
        public static bool gbMoveDownTopic(ClientInfo oClientInfo, int lTopicID)
        {
            // Moves a topic one place down among its siblings by swapping its TopicIndex with the
            // sibling that has the next higher index. Returns false when the topic row does not
            // exist or when it is already the last sibling, and true after the swap.
            int tlParentTopicID;
            string tsBaseFilter;
            int tlTempTopicID;
            int tlTopicIndex;
            int tlTempIndex;
            Recordset oRs;

            //Nach Move sicherstellen, dass alle Indicies korrekt sind
            gbRecreateTopicIndex(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "ParentTopic", "tdHelpTopics", "TopicID=" + lTopicID.ToString()));
            
            //Daten nochmal neu holen
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "TopicID,TopicIndex,ParentTopic", "tdHelpTopics", "TopicID=" + lTopicID.ToString());
            // The topic row is read again after the renumbering because its TopicIndex may have
            // changed; an unknown TopicID ends the method here with false.
            if (oRs.EOF)
                return false;
            //Auslesen der Topicdaten
            tlParentTopicID = oRs["ParentTopic"].lValue;
            tlTopicIndex = oRs["TopicIndex"].lValue;
            // Root topics use the ISNULL form so that rows with a NULL parent and rows with parent
            // 0 are treated as one level; other levels compare ParentTopic directly.
            if (tlParentTopicID == 0)
                tsBaseFilter = "ISNULL(ParentTopic,0)=0";
            else
                tsBaseFilter = "ParentTopic=" + tlParentTopicID.ToString();
            // ORDER BY is appended to the filter text so that the first row the value lookup sees
            // is the nearest following sibling. Example: siblings at 1, 2 and 3 with the topic at
            // 2 select the sibling at 3.
            tsBaseFilter = tsBaseFilter + " AND TopicIndex>" + tlTopicIndex.ToString() + " ORDER BY TopicIndex ASC";
            //TodoID des unter den aktuellen ToDo befindlichen ToDos auslesen
            tlTempTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopics", tsBaseFilter);
            // A result of 0 means no sibling has a higher index, so the topic is already last and
            // nothing is written.
            if (tlTempTopicID != 0)
            {
                //Index des TempToDos anfragen
                tlTempIndex = DataMethods.glGetDBValue(oClientInfo, "TopicIndex", "tdHelpTopics", "TopicID=" + tlTempTopicID.ToString());
                //Austausch der TodoIndizes
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopics", "TopicIndex=" + tlTempIndex.ToString(), "TopicID=" + lTopicID.ToString());
                // The neighbour receives the topic's old index; in the example the topic ends at 3
                // and the neighbour at 2. Both values were read before either update, so the order
                // of the two writes does not matter.
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopics", "TopicIndex=" + tlTopicIndex.ToString(), "TopicID=" + tlTempTopicID.ToString());

                return true;
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// Verschiebt Topic nach oben
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <returns></returns>
        public static bool gbMoveUpTopic(ClientInfo oClientInfo, int lTopicID)
        {
            // Mirror image of gbMoveDownTopic: swaps the topic's TopicIndex with the nearest
            // sibling above it. Returns false when the topic row is missing or the topic is
            // already first, true after the swap.
            int tlParentTopicID;
            string tsBaseFilter;
            int tlTempTopicID;
            int tlTopicIndex;
            int tlTempIndex;
            Recordset oRs;

            //Nach Move sicherstellen, dass alle Indicies korrekt sind
            gbRecreateTopicIndex(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "ParentTopic", "tdHelpTopics", "TopicID=" + lTopicID.ToString()));

            //Daten nochmal neu holen
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "TopicID,TopicIndex,ParentTopic", "tdHelpTopics", "TopicID=" + lTopicID.ToString());
            // Reading after the renumbering picks up the topic's current index; an unknown TopicID
            // returns false.
            if (oRs.EOF)
                return false;
            //Auslesen der Topicdaten
            tlParentTopicID = oRs["ParentTopic"].lValue;
            tlTopicIndex = oRs["TopicIndex"].lValue;
            if (tlParentTopicID == 0)
                tsBaseFilter = "ISNULL(ParentTopic,0)=0";
            else
                tsBaseFilter = "ParentTopic=" + tlParentTopicID.ToString();
            // "TopicIndex<" with DESC puts the closest lower index first. Example: siblings at 1,
            // 2 and 3 with the topic at 3 select the sibling at 2, and after the swap the topic
            // holds 2 and the neighbour 3.
            tsBaseFilter = tsBaseFilter + " AND TopicIndex<" + tlTopicIndex.ToString() + " ORDER BY TopicIndex DESC";
            //TodoID des über den aktuellen ToDo befindlichen ToDos auslesen
            tlTempTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopics", tsBaseFilter);
            // 0 means no sibling has a lower index, so the topic is already first and nothing
            // changes.
            if (tlTempTopicID != 0)
            {
                //Index des TempToDos anfragen
                tlTempIndex = DataMethods.glGetDBValue(oClientInfo, "TopicIndex", "tdHelpTopics", "TopicID=" + tlTempTopicID.ToString());
                //Austausch der TodoIndizes
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopics", "TopicIndex=" + tlTempIndex.ToString(), "TopicID=" + lTopicID.ToString());
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopics", "TopicIndex=" + tlTopicIndex.ToString(), "TopicID=" + tlTempTopicID.ToString());

                return true;
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// Erzeugt neuen Hilfetopic
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lParentTopicID"></param>
        /// <param name="sTopicName"></param>
        /// <returns></returns>
        public static int glCreateNewTopic(ClientInfo oClientInfo, int lParentTopicID, string sTopicName)
        {
            // Inserts a new active topic as the last child of lParentTopicID and returns its new
            // TopicID. The ID is taken from RecordID before the INSERT is built, and it is
            // returned without checking how many rows the execute affected.
            string tsSQL;
            int tlTopicID;

            // The $n$ markers are filled in one by one with StringFunctions.Replace; string values
            // pass through gsStr2Sql first so they are inserted as SQL literals, numbers are
            // inserted as they are.
            tsSQL = "INSERT INTO tdHelpTopics(TopicID,TopicName,ParentTopic,TopicIndex,InActive,CreationDate,CreationUser)" +
                    "VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$)";
            tlTopicID = RecordID.glGetNextRecordID(oClientInfo, "tdHelpTopics");
            tsSQL = StringFunctions.Replace(tsSQL, "$1$", tlTopicID);
            tsSQL = StringFunctions.Replace(tsSQL, "$2$", DataTools.gsStr2Sql(sTopicName));
            tsSQL = StringFunctions.Replace(tsSQL, "$3$", lParentTopicID);
            // The new TopicIndex is the largest index among the parent's children plus one:
            // children at 1 to 4 give the new topic 5, placing it at the end.
            tsSQL = StringFunctions.Replace(tsSQL, "$4$", DataMethods.glGetDBValue(oClientInfo,"MAX(TopicIndex)","tdHelpTopics","ParentTopic=" + lParentTopicID.ToString()) + 1);
            // InActive=0 makes the topic visible at once, because the tree, the searches and the
            // subtopic links all filter on InActive=0.
            tsSQL = StringFunctions.Replace(tsSQL, "$5$", 0);
            // The creation stamp uses the local clock of the server running this code and the user
            // name from the client properties.
            tsSQL = StringFunctions.Replace(tsSQL, "$6$", DataTools.gsDateTime2Sql(DateTime.Now));
            tsSQL = StringFunctions.Replace(tsSQL, "$7$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
            DataMethods2.glDBExecute(oClientInfo, tsSQL);

            return tlTopicID;
        }
        /// <summary>
        /// Erzeut neuen Text
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sTextName"></param>
        /// <returns></returns>
        public static int glCreateNewText(ClientInfo oClientInfo, int lTopicID, string sLanguageID, string sTextName)
        {
            // Appends a new text to a topic in one language. ShowIndex is the largest existing
            // ShowIndex for that topic and language plus one. Returns the new TextID when the
            // INSERT affects at least one row, otherwise 0.
            int tlTextID;
            int tlSortIndex;
            string tsSQL;

            // Computed before the INSERT so the new row is not counted: existing texts at 1 and 2
            // give the new text 3.
            tlSortIndex = DataMethods.glGetDBValue(oClientInfo, "MAX(ShowIndex)", "tdHelpTexts", "LanguageID=" + sLanguageID.gs2Sql() + " AND TopicID=" + lTopicID.ToString());

            tsSQL = "INSERT INTO tdHelpTexts(TextID,TopicID,LanguageID,TextName,ShowIndex)" +
                    "VALUES($1$,$2$,$3$,$4$,$5$)";
            tlTextID = RecordID.glGetNextRecordID(oClientInfo, "tdHelpTexts");
            tsSQL = StringFunctions.Replace(tsSQL, "$1$", tlTextID);
            tsSQL = StringFunctions.Replace(tsSQL, "$2$", lTopicID);
            tsSQL = StringFunctions.Replace(tsSQL, "$3$", DataTools.gsStr2Sql(sLanguageID));
            tsSQL = StringFunctions.Replace(tsSQL, "$4$", DataTools.gsStr2Sql(sTextName));
            tsSQL = StringFunctions.Replace(tsSQL, "$5$", tlSortIndex+1);
            // The affected-row count decides the result; when nothing was inserted the ID already
            // taken from RecordID is not returned.
            if (DataMethods2.glDBExecute(oClientInfo, tsSQL) > 0)
                return tlTextID;
            else
                return 0;
        }
        /// <summary>
        /// Schreibt die Definition eines Topics in die Datenbank CVS- WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sTopicDescField"></param>
        /// <param name="sTopicDescFieldValue"></param>
        /// <returns></returns>
        public static bool gbUpdateTopicDescription(ClientInfo oClientInfo, int lTopicID, string sLanguageID, string sTopicDescField, string sTopicDescFieldValue)
        {
            // Writes one column of a topic's description row for one language; the row is
            // identified by TopicID plus LanguageID. sTopicDescField is placed into the SQL as a
            // column name, so it has to be an actual column of tdHelpTopicDesc, such as TopicDesc
            // or Keywords, which the search methods read.
            string tsFilter = "TopicID=" + lTopicID.ToString() + " AND LanguageID=" + DataTools.gsStr2Sql(sLanguageID);
            string tsSQL;
            // An existing row gets the column updated and ChangeDate and ChangeUser stamped; its
            // creation fields stay unchanged.
            if(DataMethods.gbDBExists(oClientInfo,"TopicID", "tdHelpTopicDesc", tsFilter))
            {
                tsSQL = sTopicDescField + "=$1$,ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now) + ",ChangeUser=$2$"; 
                tsSQL = StringFunctions.Replace(tsSQL, "$1$", DataTools.gsStr2Sql(sTopicDescFieldValue));
                tsSQL = StringFunctions.Replace(tsSQL, "$2$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));

                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopicDesc", tsSQL, tsFilter);
            }
            else
            {
                // A missing row is inserted with creation stamps and only this one description
                // column set; the other columns keep their defaults until later calls fill them.
                tsSQL = "INSERT INTO tdHelpTopicDesc(TopicID,LanguageID,CreationDate,CreationUser," + sTopicDescField + ")" +
                    "VALUES($1$,$2$,$3$,$4$,$5$)";
                tsSQL = StringFunctions.Replace(tsSQL, "$1$", lTopicID);
                tsSQL = StringFunctions.Replace(tsSQL, "$2$", DataTools.gsStr2Sql(sLanguageID));
                tsSQL = StringFunctions.Replace(tsSQL, "$3$", DataTools.gsDateTime2Sql(DateTime.Now));
                tsSQL = StringFunctions.Replace(tsSQL, "$4$", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
                tsSQL = StringFunctions.Replace(tsSQL, "$5$", DataTools.gsStr2Sql(sTopicDescFieldValue));
                DataMethods2.glDBExecute(oClientInfo, tsSQL);
            }

            // Returns true on both paths; the outcome of the write is not checked.
            return true;
        }
        /// <summary>
        /// Hinterlegt ein Dokument für einen Onlinehilfetekt CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="lDocumentID"></param>
        /// <param name="sTopicDocName"></param>
        /// <returns></returns>
        public static bool gbAssignTopicDocument(ClientInfo oClientInfo, int lTopicID, string sLanguageID, int lDocumentID, string sTopicDocName = "")
        {
            //Prüfen, ob Dokument schon zugewiesen ist, soll nicht 2 mal zugewiesen sein
            string tsFilter = "TopicID=" + lTopicID.ToString() + " AND LanguageID=" + DataTools.gsStr2Sql(sLanguageID) + " AND DocumentID=" + lDocumentID.ToString();
            // On a duplicate a translated message is added to the client's error list and false is
            // returned without writing anything.
            if (DataMethods.gbDBExists(oClientInfo, "TopicDocID", "tdHelpTopicDocuments", tsFilter))
            {
                //Wurde schon hinterlegt.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dokument wurde schon hinterlegt"));
                return false;
            }
            else
            {
                //Ermitteln des Dokumentnamens
                if(string.IsNullOrEmpty(sTopicDocName))
                    sTopicDocName = DataMethods.gsGetDBValue(oClientInfo,"DocumentDesc","tdDocuments", "DocumentID=" + lDocumentID.ToString());

                // Both inserts share one transaction, so the topic link and the document reference
                // are written together or not at all.
                try
                {
                    oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

                    //Topic <-> Document assignen
                    string tsSQL = "INSERT INTO tdHelpTopicDocuments(TopicDocID,TopicID,DocumentID,LanguageID,DocumentName)" +
                        "VALUES($1$,$2$,$3$,$4$,$5$)";
                    // The key of the assignment row comes from RecordID inside the transaction,
                    // before the INSERT text is built.
                    int tlTopicDocID = RecordID.glGetNextRecordID(oClientInfo, "tdHelpTopicDocuments");
                    tsSQL = StringFunctions.Replace(tsSQL, "$1$", tlTopicDocID);
                    tsSQL = StringFunctions.Replace(tsSQL, "$2$", lTopicID);
                    tsSQL = StringFunctions.Replace(tsSQL, "$3$", lDocumentID);
                    tsSQL = StringFunctions.Replace(tsSQL, "$4$", DataTools.gsStr2Sql(sLanguageID));
                    // The stored name is cut to its first 100 characters. This is the name that
                    // $Img and $Symbol placeholders are matched against in mlGetDocument, so a
                    // longer name has to be referenced by its shortened form.
                    tsSQL = StringFunctions.Replace(tsSQL, "$5$", DataTools.gsStr2Sql(StringFunctions.Left(sTopicDocName,100)));
                    DataMethods2.glDBExecute(oClientInfo, tsSQL);

                    //Komplizierte Verbindung mit tdDocumentReferences
                    tsSQL = "INSERT INTO tdDocumentReferences(TypeID,ReferenceID,DocumentID)VALUES(41," + lTopicID.ToString() + "," + lDocumentID.ToString() + ")";
                    // Registers the topic as a reference of the document, using the topic ID as
                    // ReferenceID together with a fixed type code.
                    DataMethods2.glDBExecute(oClientInfo, tsSQL);

                    oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                }
                catch (Exception oError)
                {
                    // Any exception in either insert rolls both back; its message goes to the
                    // client's error list so the caller can show it, and false is returned.
                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    oClientInfo.oErrors.bAdd(oError.Message);
                    return false;
                }
            }

            // Reached only after a successful commit.
            return true;
        }
        /// <summary>
        /// Setzt den TextIndex eines Onlinehilfetexte neu CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTextID"></param>
        /// <returns></returns>
        public static bool gbRecreateTextIndex(ClientInfo oClientInfo, int lTextID)
        {
            // Renumbers ShowIndex for all texts of the topic that owns lTextID, keeping their
            // current order. The filter has no LanguageID, so the texts of every language of that
            // topic share one numbering, and the move methods search that same shared numbering.
            string tsFilter;
            FastRecordset oFrs;

            //Topic eines Textes ermitteln
            int lTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTexts", "TextID=" + lTextID.ToString());
            tsFilter = "ISNULL(TopicID,0)=" + lTopicID.ToString();
            // Reading ordered by ShowIndex keeps the relative order; each text's position in the
            // recordset becomes its new ShowIndex.
            oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "TextID", "tdHelpTexts", tsFilter, "", "ShowIndex");
            while (oFrs.EOF == false)
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTexts", "ShowIndex=" + oFrs.AbsolutePosition.ToString(), "TextID=" + oFrs[0].lValue.ToString());
                oFrs.MoveNext();
            }
            return true;
        }
        /// <summary>
        /// Verschiebt Text CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTextID"></param>
        /// <returns></returns>
        public static bool gbMoveDownText(ClientInfo oClientInfo, int lTextID)
        {
            // Moves a text one place down within its topic by swapping ShowIndex with the text
            // holding the next higher index. Returns false when the text row is missing or it is
            // already last, and returns true without writing anything when the text has no topic.
            int tlTopicID;
            string tsBaseFilter;
            int tlTempTextID;
            int tlTextIndex;
            int tlTempIndex;
            Recordset oRs;

            //Nach Move sicherstellen, dass alle Indicies korrekt sind
            gbRecreateTextIndex(oClientInfo, lTextID);

            //Daten nochmal neu holen, da sich der Index ev. geändert hat
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "TextID,ShowIndex,TopicID", "tdHelpTexts", "TextID=" + lTextID.ToString());
            // Read again after renumbering because ShowIndex may have changed; an unknown TextID
            // returns false.
            if (oRs.EOF)
                return false;
            //Auslesen der Todo Daten
            tlTopicID = oRs["TopicID"].lValue;
            tlTextIndex = oRs["ShowIndex"].lValue;

            // A text with TopicID 0 has no siblings to swap with, so the method ends here and
            // reports success.
            if (tlTopicID == 0)
                return true;

            tsBaseFilter = "TopicID=" + tlTopicID.ToString() ;
            // The neighbour is searched among all texts of the topic regardless of language,
            // matching the numbering from gbRecreateTextIndex; ASC puts the nearest following
            // index first.
            tsBaseFilter = tsBaseFilter + " AND ShowIndex>" + tlTextIndex.ToString() + " ORDER BY ShowIndex ASC";
            //TextID des unter den aktuellen Texen befindlichen Texte auslesen
            tlTempTextID = DataMethods.glGetDBValue(oClientInfo, "TextID", "tdHelpTexts", tsBaseFilter);
            // 0 means no text has a higher index, so the text is already last.
            if (tlTempTextID != 0)
            {
                //Index des TempTextes anfragen
                tlTempIndex = DataMethods.glGetDBValue(oClientInfo, "ShowIndex", "tdHelpTexts", "TextID=" + tlTempTextID.ToString());
                //Austausch der TextIndizes
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTexts", "ShowIndex=" + tlTempIndex.ToString(), "TextID=" + lTextID.ToString());
                // The neighbour gets the text's old index; texts at 2 and 3 trade places after
                // these two writes.
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTexts", "ShowIndex=" + tlTextIndex.ToString(), "TextID=" + tlTempTextID.ToString());

                return true;
            }
            else
            {
                return false;
            }
        }
       /// <summary>
        /// Verschiebt Text CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTextID"></param>
        /// <returns></returns>
        public static bool gbMoveUpText(ClientInfo oClientInfo, int lTextID)
        {
            // Mirror image of gbMoveDownText: swaps ShowIndex with the nearest text above it in
            // the same topic. Returns false when the text is missing or already first, true
            // without changes when it has no topic.
            int tlTopicID;
            string tsBaseFilter;
            int tlTempTextID;
            int tlTextIndex;
            int tlTempIndex;
            Recordset oRs;

            //Nach Move sicherstellen, dass alle Indicies korrekt sind
            gbRecreateTextIndex(oClientInfo, lTextID);

            //Daten nochmal neu holen
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "TextID,ShowIndex,TopicID", "tdHelpTexts", "TextID=" + lTextID.ToString());
            if (oRs.EOF)
                return false;
            //Auslesen der Texte Daten
            tlTopicID = oRs["TopicID"].lValue;
            tlTextIndex = oRs["ShowIndex"].lValue;
            if (tlTopicID == 0)
                return true;

            tsBaseFilter = "TopicID=" + tlTopicID.ToString();
            // "ShowIndex<" with DESC puts the closest lower index first; a text at 3 with
            // neighbours at 1 and 2 swaps with the one at 2.
            tsBaseFilter = tsBaseFilter + " AND ShowIndex<" + tlTextIndex.ToString() + " ORDER BY ShowIndex DESC";
            //TextID des über den aktuellen Text befindlichen Textes auslesen
            tlTempTextID = DataMethods.glGetDBValue(oClientInfo, "TextID", "tdHelpTexts", tsBaseFilter);
            // 0 means no text has a lower index, so the text is already first.
            if (tlTempTextID != 0)
            {
                //Index des Temptextes anfragen
                tlTempIndex = DataMethods.glGetDBValue(oClientInfo, "ShowIndex", "tdHelpTexts", "TextID=" + tlTempTextID.ToString());
                //Austausch der TextIndizes
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTexts", "ShowIndex=" + tlTempIndex.ToString(), "TextID=" + lTextID.ToString());
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTexts", "ShowIndex=" + tlTextIndex.ToString(), "TextID=" + tlTempTextID.ToString());

                return true;
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// Wandelt eine Topicbezeichnung in einen Direktaufrufnamen um
        /// </summary>
        /// <param name="sTopicDesc"></param>
        /// <param name="lTopicID"></param>
        /// <returns></returns>
        private static string msConvertTopicDescToDirectCallName(string sTopicDesc, int lTopicID)
        {
            // Builds one URL-style segment from a topic description: each character is first
            // replaced by its entry in oReplacements if it has one, umlauts and ß being spelled
            // out and spaces, underscores and angle brackets becoming hyphens, and the result is
            // then kept only if it matches the allowed pattern.
            Dictionary<string, string> oReplacements = new Dictionary<string, string>();
            oReplacements.Add(" ", "-");
            oReplacements.Add("_", "-");
            oReplacements.Add("ä", "ae");
            oReplacements.Add("Ä", "Ae");
            oReplacements.Add("ö", "oe");
            oReplacements.Add("Ö", "Oe");
            oReplacements.Add("ü", "ue");
            oReplacements.Add("Ü", "Ue");
            oReplacements.Add("ß", "ss");
            oReplacements.Add("<", "-");
            oReplacements.Add(">", "-");

            FastString ofsName = new FastString();
            string tsName = string.Empty;
            string tsChar;
            // The pattern allows digits, ASCII letters and the hyphen; the hyphen at the end of
            // the class is literal, not a range.
            RegEx oAllowedChars = new RegEx("[0-9a-zA-Z-]");

            // Example: "Kunden anlegen (neu)" becomes "Kunden-anlegen-neu"; the spaces turn into
            // hyphens, while the parentheses are neither in the map nor in the pattern and are
            // dropped.
            for (int tlIndex = 0; tlIndex <= sTopicDesc.Length - 1; tlIndex++)
            {
                tsChar = sTopicDesc[tlIndex].ToString();
                if (oReplacements.ContainsKey(tsChar))
                    tsChar = oReplacements[tsChar];

                //Nur erlaubte Zeichen übernehmen
                if (oAllowedChars.bMatches(tsChar))
                    ofsName.bAppend(tsChar);
            }

            tsName = ofsName.sString;
            // When nothing survives, such as a description made only of punctuation for topic 17,
            // the segment becomes "Topic-17", so it is never empty.
            if (string.IsNullOrEmpty(tsName))
                tsName = "Topic-" + lTopicID.ToString();

            return tsName;
        }
        /// <summary>
        /// Schreibt die Direktaufrufnamen aller Topics für alle Sprachen neu
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        public static bool gbRewriteHelpTopicDirectCallNames(ClientInfo oClientInfo)
        {
            // Recomputes DirectCallName for every topic description row, one language at a time.
            // Languages come from tdHelpTopicDesc grouped by LanguageID, so only languages with at
            // least one description are processed.
            FastRecordset oFrsLanguages = DataMethods.gfrsGetFastRecordset(oClientInfo, "LanguageID", "tdHelpTopicDesc", "", "LanguageID", "");
            while (!oFrsLanguages.EOF)
            {
                // Built fresh for each language: maps each TopicID to its parent and its
                // description in that language; topics without a description in that language are
                // not in it.
                Dictionary<int, TopicDirectCallNameHelper> oTopics = new Dictionary<int, TopicDirectCallNameHelper>();
                // The inner join with the LanguageID condition keeps only topics that have a
                // description row in the language being processed.
                FastRecordset oFrsTopics = DataMethods.gfrsGetFastRecordset(oClientInfo, "D.TopicDesc,T.TopicID,T.ParentTopic", "tdHelpTopics T INNER JOIN tdHelpTopicDesc D ON D.TopicID = T.TopicID AND LanguageID = " + oFrsLanguages[0].sValue.gs2Sql(), "", "", "");

                //Alle Topics der Sprache einlesen
                while (!oFrsTopics.EOF)
                {
                    // The ContainsKey check skips repeated rows for the same TopicID, so the first
                    // description read for a topic is the one used.
                    if (!oTopics.ContainsKey(oFrsTopics[1].lValue))
                        oTopics.Add(oFrsTopics[1].lValue, new TopicDirectCallNameHelper() { lParentTopic = oFrsTopics[2].lValue, sDesc = oFrsTopics[0].sValue });
                    oFrsTopics.MoveNext();
                }

                // The same recordset is walked a second time after rewinding, now that every topic
                // of this language can be looked up as a parent.
                oFrsTopics.MoveFirst();
                TopicDirectCallNameHelper oTopic;
                string tsDirectCallName = string.Empty;
                while (!oFrsTopics.EOF)
                {
                    // Every topic read in the first pass is in the dictionary, so the skip branch
                    // only guards against a key that was not added.
                    if (oTopics.ContainsKey(oFrsTopics[1].lValue))
                        oTopic = oTopics[oFrsTopics[1].lValue];
                    else
                    {
                        oFrsTopics.MoveNext();
                        continue;
                    }

                    // The topic's own segment is built first; ancestors are put in front of it
                    // while walking up.
                    tsDirectCallName = msConvertTopicDescToDirectCallName(oTopic.sDesc, oFrsTopics[1].lValue);

                    //Pfad über die Parents aufbauen
                    while (oTopic.lParentTopic > 0)
                    {
                        // The walk stops at a parent that has no description in this language, so
                        // the path then begins below that parent. Example: "Stammdaten" > "Kunden"
                        // > "Kunden anlegen" gives "Stammdaten/Kunden/Kunden-anlegen".
                        if (oTopics.ContainsKey(oTopic.lParentTopic))
                            oTopic = oTopics[oTopic.lParentTopic];
                        else
                            break;

                        // Each ancestor segment is joined with "/", so the finished name reads
                        // from the outermost described ancestor down to the topic.
                        tsDirectCallName = msConvertTopicDescToDirectCallName(oTopic.sDesc, oFrsTopics[1].lValue) + "/" + tsDirectCallName;
                    }

                    // The path is written only into this language's description row of the topic.
                    DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopicDesc", "DirectCallName=" + tsDirectCallName.gs2Sql(), "TopicID=" + oFrsTopics[1].lValue.ToString() + " AND LanguageID=" + oFrsLanguages[0].sValue.gs2Sql());
                    oFrsTopics.MoveNext();
                }
                // Closes the topic recordset before the next language opens a new one.
                oFrsTopics.Close();

                oFrsLanguages.MoveNext();
            }
            oFrsLanguages.Close();

            // Returns true whenever the loops complete; individual update results are not checked.
            return true;
        }
        /// <summary>
        /// Liefert die Vorschau einer Textversion. Ohne VersionID wird die letzte Version verwendet.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTextID"></param>
        /// <param name="lVersionID"></param>
        /// <returns></returns>
        public static string gsGetHelpTextPreView(ClientInfo oClientInfo, int lTextID, int lVersionID)
        {
            // TextID 0 yields an empty preview without any database access.
            if (lTextID == 0)
                return "";

            // Without a VersionID the highest VersionID of the text is used, meaning the newest
            // version whether released or not; ORDER BY is appended to the filter so that row is
            // the one read.
            if (lVersionID == 0)
                lVersionID = DataMethods.glGetDBValue(oClientInfo, "VersionID", "tdHelpTextVersions", "TextID=" + lTextID.ToString() + " ORDER BY VersionID DESC");

            // A text that has no versions yields an empty preview.
            if (lVersionID == 0)
                return "";

            // The VersionID is paired with TextID, so a version belonging to another text produces
            // empty content.
            string tsText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdHelpTextVersions", "VersionID=" + lVersionID.ToString() + " AND TextID=" + lTextID.ToString());
            tsText = gsGetHelpTextPreview(oClientInfo, lTextID, tsText);

            return tsText;
        }
        /// <summary>
        /// Bereitet einen Text für die Vorschau auf
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTextID"></param>
        /// <param name="sText"></param>
        /// <returns></returns>
        public static string gsGetHelpTextPreview(ClientInfo oClientInfo, int lTextID, string sText)
        {
            // The text's topic and language are read from its row; they decide which attached
            // documents, link targets and alternative languages apply during expansion.
            if (lTextID == 0)
                return "";

            int tlTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTexts", "TextID=" + lTextID.ToString());
            string tsLanguageID = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdHelpTexts", "TextID=" + lTextID.ToString());

            // Documents are expanded first, then internal links in their preview form, ">>" plus
            // the description without a click handler, then embedded $Text placeholders
            // highlighted for preview and filtered by the current user's edition flags. Line
            // breaks are converted last, so breaks inside embedded texts also become <br>.
            gReplaceDocuments(oClientInfo, tlTopicID, tsLanguageID, ref sText);
            gReplaceInternalLinkPreview(oClientInfo, tlTopicID, tsLanguageID, ref sText);
            gReplaceText(oClientInfo, tsLanguageID, ref sText, oClientInfo.oClientProperties.sEditionFlags, true);
            sText = msReplaceCRLFwithBR(sText);

            return sText;
        }
        /// <summary>
        /// Ersetzt Zeilenumbrüche durch HTML Umbrüche
        /// </summary>
        /// <param name="sText"></param>
        /// <returns></returns>
        private static string msReplaceCRLFwithBR(string sText)
        {
            // Where Environment.NewLine is CRLF, replacing it first turns each pair into a single
            // <br>, and the second pass handles bare LF. Doing LF first would leave a carriage
            // return in front of every <br>.
            sText = sText.Replace(Environment.NewLine, "<br>");
            return sText.Replace("\n", "<br>");
        }
        #region Routinen, die in verschiedenen HelpClasse verwendet werden
        /// <summary>
        /// Ermittelt den Wert eines Platzhalters
        /// </summary>
        /// <param name="sText"></param>
        /// <param name="sPlaceholder"></param>
        /// <returns></returns>
        private static string msGetPlaceholderValue(ref string sText, string sPlaceholder)
        {
            // Returns the value of the first "$Name,...$" placeholder in sText: the characters
            // between the comma after the name and the next "$". Example: for "$Img,logo,200$" the
            // value starts the name's length plus two characters after the opening "$" and ends
            // before the closing "$", giving "logo,200". sText is passed by reference but not
            // changed.
            int Index = StringFunctions.InStr(-1, sText, "$" + sPlaceholder + ",", false);
            // The closing "$" is searched from the start of the value, so commas inside the value
            // belong to it and the caller splits them later.
            int lLinkEnde = StringFunctions.InStr(Index + sPlaceholder.Length + 2, sText, "$", false);
            // The length is the distance from the start of the value to the closing "$": in the
            // example the closing "$" is 13 characters after the opening one, and 13 minus 3 for
            // "Img" minus 2 gives 8.
            string sLink = StringFunctions.Mid(sText, Index + sPlaceholder.Length + 2, lLinkEnde - Index - sPlaceholder.Length - 2);

            return sLink;
        }
        /// <summary>
        /// Ermittelt die DocumentID des angeforderten Dokuments, ggf. über die Alternativsprache
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sDocumentName"></param>
        /// <returns></returns>
        private static int mlGetDocument(ClientInfo oClientInfo, int lTopicID, string sLanguageID, string sDocumentName)
        {
            // Finds the DocumentID attached to the topic under sDocumentName in one language. If
            // none is found, the lookup is repeated with the language's alternative from
            // tdHelpAlternativeLanguages, or with "*" when the language has no alternative row;
            // "*" itself is not retried further. Returns 0 when no document is found.
            string tsFilter;
            //Filter bauen
            tsFilter = "TopicID=" + lTopicID.ToString();
            tsFilter = DataTools.gsClauseAnd(tsFilter, "LanguageID=" + DataTools.gsStr2Sql(sLanguageID));
            // LIKE instead of equality means the name is compared the way the database compares
            // LIKE patterns, so SQL wildcard characters in a placeholder name act as wildcards.
            tsFilter = DataTools.gsClauseAnd(tsFilter, "DocumentName LIKE " + DataTools.gsStr2Sql(sDocumentName));

            int DocumentID = DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tdHelpTopicDocuments", tsFilter);
            
            //Wenn nicht gefunden dann über AlternativeLanuage versuchen
            if(DocumentID == 0 && sLanguageID != "*")
            {
                // Only the first alternative row is used for the retry.
                FastRecordset tFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "AlternativeLanguageID", "tdHelpAlternativeLanguages", "LanguageID=" + DataTools.gsStr2Sql(sLanguageID));
                if (tFrs.EOF)
                    DocumentID = mlGetDocument(oClientInfo, lTopicID, "*", sDocumentName);
                else
                    DocumentID = mlGetDocument(oClientInfo, lTopicID, tFrs[0].sValue, sDocumentName);
            }
            return DocumentID;
        }
        /// <summary>
        /// Translate all image and symbol placeholders with the weblink for the document
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sVersionText"></param>
        public static void gReplaceDocuments(ClientInfo oClientInfo, int lTopicID, string sLanguageID, ref string sVersionText)
        {
            // Expands $Symbol,Name[,Width]$ and $Img,Name[,Width]$ placeholders into <img> tags
            // that point at the document's web link. Names go through mlGetDocument with its
            // language fallback; a name that resolves to no document removes the placeholder from
            // the text.
            string sPlaceholder;
            int lDocumentID;
            string xLink;
            string xMyImg;
            //New Placeholder for symbols in the text
            while (StringFunctions.InStr(-1, sVersionText, "$Symbol", false) > 0)
            {
                sPlaceholder = msGetPlaceholderValue(ref sVersionText, "Symbol");
                // If the exact placeholder text rebuilt from the extracted value is not in the
                // text, a replacement would change nothing and the loop would repeat forever, so
                // the expansion stops here instead.
                if (sVersionText.IndexOf("$Symbol," + sPlaceholder + "$", StringComparison.Ordinal) < 0)
                    break;
                xMyImg = "";
                // With a width, "$Symbol,arrow,16$" gives width='16px' and looks up the document
                // named "arrow"; without a comma the whole value is the document name.
                if (sPlaceholder.Contains(","))
                {
                    xMyImg = " width='" + sPlaceholder.Split(',')[1] + "px'";
                    lDocumentID = mlGetDocument(oClientInfo, lTopicID, sLanguageID, sPlaceholder.Split(',')[0]);
                }
                else
                    lDocumentID = mlGetDocument(oClientInfo, lTopicID, sLanguageID, sPlaceholder);

                // An unknown document removes the placeholder, so the text shows nothing in its
                // place.
                if (lDocumentID == 0)
                    sVersionText = StringFunctions.Replace(sVersionText, "$Symbol," + sPlaceholder + "$", "", true);
                else
                {
                    string tsHtmlConvertedContent = "";
                    // The link comes from the document module using the request's SSL flag; the
                    // HTML-converted content it can also return is not used here.
                    xLink = DocDocumentsT.gsGetDocumentLink(oClientInfo, oClientInfo.bSSLRequest, lDocumentID, false, "", ref tsHtmlConvertedContent);
                    string sReplace = "<img " + xMyImg + " src=\"" + xLink + "\">"; 
                    sVersionText = StringFunctions.Replace(sVersionText, "$Symbol," + sPlaceholder + "$", sReplace, true);
                }

            }
            // $Img placeholders are handled after all $Symbol placeholders have been replaced.
            while (StringFunctions.InStr(-1, sVersionText, "$Img", false) > 0)
            {
                // Class and click handler are reset for every image, so a width on one image does
                // not carry over to the next.
                string tsClass = "ContentImage";
                string tsImgClick = "";

                sPlaceholder = msGetPlaceholderValue(ref sVersionText, "Img");
                if (sVersionText.IndexOf("$Img," + sPlaceholder + "$", StringComparison.Ordinal) < 0)
                    break;
                xMyImg = "";
                if (sPlaceholder.Contains(","))
                {
                    // A width also makes the image clickable: "$Img,Screenshot,300$" gets
                    // width='300px', class ContentImageClick and an onclick that passes the link
                    // to the page function mOnImageClick.
                    xMyImg = " width='" + sPlaceholder.Split(',')[1] + "px'";
                    tsClass = "ContentImageClick";
                    lDocumentID = mlGetDocument(oClientInfo, lTopicID, sLanguageID, sPlaceholder.Split(',')[0]);
                }
                else
                    lDocumentID = mlGetDocument(oClientInfo, lTopicID, sLanguageID, sPlaceholder);

                if (lDocumentID == 0)
                    sVersionText = StringFunctions.Replace(sVersionText, "$Img," + sPlaceholder + "$", "", true);
                else
                {
                    string tsHtmlConvertedContent = "";
                    xLink = DocDocumentsT.gsGetDocumentLink(oClientInfo, oClientInfo.bSSLRequest, lDocumentID, false, "", ref tsHtmlConvertedContent);

                    if (xMyImg != "")
                        tsImgClick = "onclick=\"mOnImageClick('"+ xLink + "');\"";

                    // Each image is wrapped in its own ContentImageDiv block.
                    string sReplace = "<div class=\"ContentImageDiv\" ><img " + xMyImg + "  " + tsImgClick + " class=\"" + tsClass + "\" src=\"" + xLink + "\"></div>";
                    sVersionText = StringFunctions.Replace(sVersionText, "$Img," + sPlaceholder + "$", sReplace, true);
                }
            }
        }
        #endregion

        #region Routinen, die nur in HelpClass, das für die Anzeige verwendet wird, aufgerufen werden
        /// <summary>
        /// Verwandelt die Links auf andere Topics in die echten HTML Code
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sVersionText"></param>
        public static void gReplaceInternalLink(ClientInfo oClientInfo, int lTopicID, string sLanguageID, ref string sVersionText, string sEdition, string sLinkClass = "")
        {
            // Expands $Link,TopicName$ placeholders into labels whose onclick calls the page
            // function mOnLinkClick with the target TopicID. A link whose target topic is excluded
            // by edition rules for sEdition is replaced by an empty string. sLinkClass overrides
            // the default CSS class "Link".
            string sPlaceholder;
            string sTopicName = "";
            int lID;
            string sTopicDesc;
            string sLink;
            string sTopicEdition;
            string sTopicNotEdition;
            bool tbShow = true;

            string tsLinkClass = "Link";
            if (!string.IsNullOrEmpty(sLinkClass))
                tsLinkClass = sLinkClass;

            while (StringFunctions.InStr(-1, sVersionText, "$Link", false) > 0)
            {
                tbShow = true;
                sPlaceholder = msGetPlaceholderValue(ref sVersionText, "Link");
                // Same stop as in gReplaceDocuments when the rebuilt placeholder text is not
                // present, which would otherwise repeat the loop forever.
                if (sVersionText.IndexOf("$Link," + sPlaceholder + "$", StringComparison.Ordinal) < 0)
                    break;

                // Only the part before the first comma is the topic name; the empty catch keeps an
                // unexpected split result from ending the expansion.
                try
                {
                    sTopicName = "";
                    sTopicName = StringFunctions.Split(sPlaceholder, ",")[0];
                }
                catch
                {
                }

                if (string.IsNullOrEmpty(sTopicName))
                    sVersionText = StringFunctions.Replace(sVersionText, "$Link," + sPlaceholder + "$", "", true);

                // The target is found by exact TopicName; its Edition and NotEdition lists are
                // read with the same filter.
                lID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopics", "TopicName = " + sTopicName.gs2Sql());
                sTopicEdition = DataMethods.gsGetDBValue(oClientInfo, "Edition", "tdHelpTopics", "TopicName = " + sTopicName.gs2Sql());
                sTopicNotEdition = DataMethods.gsGetDBValue(oClientInfo, "NotEdition", "tdHelpTopics", "TopicName = " + sTopicName.gs2Sql());
                // A non-empty Edition list hides the link unless one of its editions matches the
                // user's flags; when sEdition is given, a matching entry in NotEdition hides it
                // too. Example: Edition "PRO" with user flags that do not include PRO hides the
                // link.
                if (!string.IsNullOrEmpty(sTopicEdition) && !mbCheckEdition(oClientInfo, sTopicEdition, sEdition))
                    tbShow = false;

                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, sTopicNotEdition, sEdition))
                    tbShow = false;

                // When the target has no description in the link's language,
                // msGetAlternativeLanguageTopicDesc walks the alternative languages and ends at
                // the topic name.
                sTopicDesc = DataMethods.gsGetDBValue(oClientInfo, "TopicDesc", "tdHelpTopicDesc", "TopicID=" + lID.ToString() + " AND LanguageID=" + DataTools.gsStr2Sql(sLanguageID));

                if (string.IsNullOrEmpty(sTopicDesc))
                    sTopicDesc = msGetAlternativeLanguageTopicDesc(oClientInfo, sLanguageID, lID);

                // "&gt;&gt;" renders as ">>" in front of the description.
                sLink = "<label onclick=\"mOnLinkClick('" + lID.ToString().Trim() + "',true);\" class='" + tsLinkClass + "'>" + "&gt;&gt; " + sTopicDesc + "</label>";

                if (tbShow)
                    sVersionText = StringFunctions.Replace(sVersionText, "$Link," + sPlaceholder + "$", sLink, true);
                else
                    sVersionText = StringFunctions.Replace(sVersionText, "$Link," + sPlaceholder + "$", string.Empty, true);
            }
        }
        /// <summary>
        /// Berechnet die vollständigen Baumbezeichnungen (CompleteTree) für alle Sprachen CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        public static void gCalculateCompleteTreeDescs(ClientInfo oClientInfo)
        {
            //Loop durch alle Sprachen
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "LanguageID", "tdUserLanguages");
            // Recomputes CompleteTree for each language in tdUserLanguages, starting at the root
            // (ParentTopic 0) every time. gsGetSearchResults filters on CompleteTree, so quick
            // search reflects renamed or moved topics only after this runs.
            while(!oFrs.EOF)
            {
                gCalculateCompleteTreeDescs(oClientInfo, 0, oFrs[0].sValue);
                oFrs.MoveNext();
            }
        }
        /// <summary>
        /// Berechnet die vollständigen Baumbezeichnungen (CompleteTree) unterhalb eines Topics CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        private static void gCalculateCompleteTreeDescs(ClientInfo oClientInfo, int lStartTopicID, string sLanguageID)
        {
            // Walks the subtree depth first. Each child's CompleteTree becomes its ancestors'
            // descriptions followed by its own, separated by spaces, e.g. "Stammdaten Kunden
            // Kunden anlegen" for a topic two levels down.
            string tsSeperatorchar = " ";
            //Alle untergeordneten Topics holen
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "TopicID", "tdHelpTopics", "ParentTopic = " + lStartTopicID.ToString());
            while(!oFrs.EOF)
            {
                // Children of the root get an empty ancestor string and are skipped, so their
                // CompleteTree keeps whatever value it had; their own children are still
                // processed.
                string tsCompleteTreeDesc = msGetParentHirachiDescs(oClientInfo, oFrs[0].lValue, sLanguageID, tsSeperatorchar);
                if (!string.IsNullOrEmpty(tsCompleteTreeDesc.Trim()))  //Trim Find was ein leerer String machen kann.
                {
                    // If the topic has no description in this language, the stored value ends with
                    // the separator.
                    tsCompleteTreeDesc += tsSeperatorchar + DataMethods.gsGetDBValue(oClientInfo, "TopicDesc", "tdHelpTopicDesc", "TopicID=" + oFrs[0].lValue.ToString() + " AND LanguageID=" + sLanguageID.gs2Sql());
                    tsCompleteTreeDesc = "CompleteTree=" + tsCompleteTreeDesc.gs2Sql();
                    // Only this language's description row of the topic is updated.
                    DataMethods2.glDBUpdate(oClientInfo, "tdHelpTopicDesc", tsCompleteTreeDesc, "TopicID=" + oFrs[0].lValue.ToString() + " AND LanguageID=" + sLanguageID.gs2Sql());
                }

                //Call into children
                gCalculateCompleteTreeDescs(oClientInfo, oFrs[0].lValue, sLanguageID);
                // Moves on only after the child's whole subtree has been processed.
                oFrs.MoveNext();
            }
        }
        /// <summary>
        /// Führt eine rekursive Abfrage durch um den parent Hirachine eines Topics zu ermittlen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sSeperatorChar"></param>
        /// <returns></returns>
        private static string msGetParentHirachiDescs(ClientInfo oClientInfo, int lTopicID, string sLanguageID, string sSeperatorChar)
        {
            // Builds the chain of ancestor descriptions of lTopicID from the root down, joined
            // with sSeperatorChar and without the topic's own description. Example with " / " for
            // a topic under "Kunden" under "Stammdaten": "Stammdaten / Kunden". A topic whose
            // parent is 0 yields an empty string.
            string lRetString = string.Empty;
            int lParentTopic = DataMethods.glGetDBValue(oClientInfo, "ParentTopic", "tdHelpTopics", "TopicID=" + lTopicID.ToString());
            if (lParentTopic == 0)
                return lRetString;

            string sTopicDesc = DataMethods.gsGetDBValue(oClientInfo, "TopicDesc", "tdHelpTopicDesc", "TopicID=" + lParentTopic.ToString() + " AND LanguageID=" + sLanguageID.gs2Sql());
            // The recursive call returns the part above the parent; when that part is empty the
            // result starts with the separator, which is stripped below, so "" + " / " +
            // "Stammdaten" becomes "Stammdaten".
            lRetString = msGetParentHirachiDescs(oClientInfo, lParentTopic, sLanguageID, sSeperatorChar) + sSeperatorChar + sTopicDesc;

            //Führendes Seperatorzeichen entfernen
            if (lRetString.StartsWith(sSeperatorChar))
                lRetString = lRetString.Substring(sSeperatorChar.Length);

            return lRetString;
        }
        /// <summary>
        /// Wird für die direkte Übergabe von WindowNames benutzt -> CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sHirachiString"></param>
        private static void msGetParentHirachi(ClientInfo oClientInfo, int lTopicID, ref string sHirachiString)
        {
            // Puts each ancestor ID followed by ";" in front of sHirachiString, nearest parent
            // first and then further up, so for topic 30 under 20 under 10 the string "x" becomes
            // "10;20;x".
            int lParentTopic = DataMethods.glGetDBValue(oClientInfo, "ParentTopic", "tdHelpTopics", "TopicID=" + lTopicID.ToString());
            // The walk ends at a parent of 0, leaving the string unchanged for root topics.
            if (lParentTopic > 0)
            {
                sHirachiString = lParentTopic.ToString() + ";" + sHirachiString;
                msGetParentHirachi(oClientInfo, lParentTopic, ref sHirachiString);
            }
        }
        /// <summary>
        /// Verwandelt die Links auf andere Topics in die echten HTML Code
        /// Dieses wird für die Vorschau benötigt. Dort kann kein Klick ausgeführt werden.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sVersionText"></param>
        /// <returns></returns>
        public static void gReplaceInternalLinkPreview(ClientInfo oClientInfo, int lTopicID, string sLanguageID, ref string sVersionText)
        {
            // Preview form of gReplaceInternalLink: each $Link,TopicName$ becomes ">>" followed by
            // the target's description in sLanguageID, with no click handler, no edition filter
            // and no alternative-language fallback. The topic is matched with LIKE instead of
            // equality.
            string sPlaceholder;
            string sTopicName = "";
            int lID;
            string sTopicDesc;
            string sLink;

            while (StringFunctions.InStr(-1, sVersionText, "$Link", false) > 0)
            {
                sPlaceholder = msGetPlaceholderValue(ref sVersionText, "Link");
                if (sVersionText.IndexOf("$Link," + sPlaceholder + "$", StringComparison.Ordinal) < 0)
                    break;

                try
                {
                    sTopicName = "";
                    sTopicName = StringFunctions.Split(sPlaceholder, ",")[0];
                }
                catch
                {
                }

                if (string.IsNullOrEmpty(sTopicName))
                    sVersionText = StringFunctions.Replace(sVersionText, "$Link," + sPlaceholder + "$", "", true);

                lID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopics", "TopicName LIKE " + DataTools.gsStr2Sql(sTopicName));
                // If the topic or its description is not found, the link shows only ">>".
                sTopicDesc = DataMethods.gsGetDBValue(oClientInfo, "TopicDesc", "tdHelpTopicDesc", "TopicID=" + lID.ToString() + " AND LanguageID=" + DataTools.gsStr2Sql(sLanguageID));
                sLink = "&gt;&gt; " + sTopicDesc;

                sVersionText = StringFunctions.Replace(sVersionText, "$Link," + sPlaceholder + "$", sLink, true);
            }
        }
        /// <summary>
        /// Verwandelt Links zu externen Seiten ($ExtLink,URL,Beschreibung$) in HTML Links
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sVersionText"></param>
        /// <returns></returns>
        public static void gReplaceExternalLink(ClientInfo oClientInfo, int lTopicID, string sLanguageID, ref string sVersionText)
        {
            // Expands $ExtLink,URL,Description$ into an <a> element. The value is split at commas:
            // the URL is the part before the first comma and the description the part after it.
            string sPlaceholder;
            string sURL = "";
            string sDescription = "";
            string sLink;

            while (StringFunctions.InStr(-1, sVersionText, "$ExtLink", false) > 0)
            {
                sPlaceholder = msGetPlaceholderValue(ref sVersionText, "ExtLink");
                if (sVersionText.IndexOf("$ExtLink," + sPlaceholder + "$", StringComparison.Ordinal) < 0)
                    break;

                try
                {
                    sURL = "";
                    sDescription = "";
                    sURL = StringFunctions.Split(sPlaceholder, ",")[0];
                    // Without a second part, index 1 throws, the catch keeps the URL already read,
                    // and the description stays empty.
                    sDescription = StringFunctions.Split(sPlaceholder, ",")[1];
                }
                catch
                {
                }

                // A placeholder without a URL is removed from the text.
                if (string.IsNullOrEmpty(sURL))
                    sVersionText = StringFunctions.Replace(sVersionText, "$ExtLink," + sPlaceholder + "$", "", true);
                else
                {
                    // "$ExtLink,URL$" uses the URL itself as the visible link text.
                    if (string.IsNullOrEmpty(sDescription))
                        sDescription = sURL;
                    sLink = "<a href=\"" + sURL + "\">" + sDescription + "</a>";

                    sVersionText = StringFunctions.Replace(sVersionText, "$ExtLink," + sPlaceholder + "$", sLink, true);
                }
            }
        }
        /// <summary>
        /// Prüft ob ein Dokumentenname schon für die angegebene Sprache bzw alternative verwendet wird.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sDocumentName"></param>
        /// <returns></returns>
        public static bool gbCheckDocumentName(ClientInfo oClientInfo, int lTopicID, string sLanguageID, string sDocumentName)
        {
            // Returns true when sDocumentName is still free for the topic and language, false when
            // a row already uses it. An empty language is checked as "*", the same value
            // mlGetDocument uses as its last fallback; LIKE compares names the way the database
            // does.
            string tsFilter;
            if (string.IsNullOrEmpty(sLanguageID))
                sLanguageID = "*";

            //Filter bauen
            tsFilter = "TopicID=" + lTopicID.ToString();
            tsFilter = tsFilter + " AND LanguageID=" + DataTools.gsStr2Sql(sLanguageID);
            tsFilter = tsFilter + " AND DocumentName LIKE " + DataTools.gsStr2Sql(sDocumentName);

            if (DataMethods.gbDBExists(oClientInfo, "*", "tdHelpTopicDocuments", tsFilter))
                return false;
            else
                return true;
        }
        /// <summary>
        /// Ermittelt das Image für die Statusanzeige im Verwaltungsknoten CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTextID"></param>
        public static string gsGetTextStatusImage(ClientInfo oClientInfo, int lTextID)
        {
            // Picks a status icon for a text from its newest version (highest VersionID) and from
            // whether any version is currently released, meaning ReleaseDate set and UnReleaseDate
            // empty.
            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdHelpTextVersions", "TextID=" + lTextID.ToString(), "", "VersionID DESC");
            bool bExists = DataMethods.gbDBExists(oClientInfo, "*", "tdHelpTextVersions", "TextID=" + lTextID.ToString() + " AND ReleaseDate IS NOT NULL AND UnReleaseDate IS NULL");

            // A text without any version gets notextversions.gif.
            if (oRs.EOF)
                return "notextversions.gif";
            else
            {
                // No released version gives noreleasedtexts.gif. Otherwise a newest version that
                // was never released or has been withdrawn means a draft sits on top of the
                // released one (Edit.gif), and a newest version that is itself released and active
                // gives checked.gif.
                if (!bExists)
                    return "noreleasedtexts.gif";
                else if (oRs["ReleaseDate"].dtValue == DataTypeFunctions.dtNull || (oRs["ReleaseDate"].dtValue != DataTypeFunctions.dtNull && oRs["UnReleaseDate"].dtValue != DataTypeFunctions.dtNull))
                    return "Edit.gif";
                else if (oRs["ReleaseDate"].dtValue != DataTypeFunctions.dtNull && oRs["UnReleaseDate"].dtValue == DataTypeFunctions.dtNull)
                    return "checked.gif";
                else
                    return "";
            }
        }
        /// <summary>
        /// Markiert eine Textversion als aktuelle release Version
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lVersionID"></param>
        public static bool gbReleaseTextVersion(ClientInfo oClientInfo, int lVersionID)
        {
            // Makes lVersionID the released version of its text. An unknown VersionID returns
            // false before any transaction starts.
            if (!DataMethods.gbDBExists(oClientInfo, "*", "tdHelpTextVersions", "VersionID=" + lVersionID.ToString()))
                return false;

            try
            {
                // All three updates share one transaction; any exception rolls them back and the
                // method returns false.
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

                int tlTextID, tlCurrentVersion;
                //Aktuelle Version ermitteln 
                tlTextID = DataMethods.glGetDBValue(oClientInfo, "TextID", "tdHelpTextVersions", "VersionID=" + lVersionID.ToString());
                // CurrentVersion holds the version released so far; it is 0 for a text that never
                // had a released version, and then the first update matches no row.
                tlCurrentVersion = DataMethods.glGetDBValue(oClientInfo, "CurrentVersion", "tdHelpTexts", "TextID=" + tlTextID.ToString());

                //aktuelle Version auf unreleased setzen
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTextVersions", "UnReleaseDate=" + DataTools.gsDateTime2Sql(DateTime.Now) + ",UnReleaseUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "VersionID=" + tlCurrentVersion.ToString());
                // The old version is stamped unreleased first and the new one released second. If
                // lVersionID already is the current version, the second update clears the stamp
                // the first just wrote, so it stays released; the reverse order would leave it
                // unreleased.
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTextVersions", "UnReleaseDate=NULL,UnReleaseUser=NULL,ReleaseDate=" + DataTools.gsDateTime2Sql(DateTime.Now) + ",ReleaseUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), "VersionID=" + lVersionID.ToString());
                // CurrentVersion is what the display, preview and search code read as the text's
                // content.
                DataMethods2.glDBUpdate(oClientInfo, "tdHelpTexts", "CurrentVersion=" + lVersionID.ToString(), "TextID=" + tlTextID.ToString());

                oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            }
            catch
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            return true;
        }
        /// <summary>
        /// Ersetzt die Textplatzhalter ($Text,Topic,Textname$) durch den Inhalt des referenzierten Textes
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sVersionText"></param>
        /// <param name="sEdition"></param>
        /// <param name="bPreview"></param>
        public static void gReplaceText(ClientInfo oClientInfo, string sLanguageID, ref string sVersionText, string sEdition, bool bPreview = false)
        {
            // Replaces each $Text,TopicName,TextName$ with the current version of that text in
            // sLanguageID, wrapped in a DivHelpText block with an edition label. After each
            // replacement the whole text is passed again through link, document and text
            // expansion, so placeholders inside embedded content are expanded too. Texts excluded
            // by edition rules are replaced by an empty string.
            string sPlaceholder;
            string sTopicName = "";
            string sTextName = "";
            string sTextEdition;
            string sTextNotEdition;
            int lVersionID;
            string sTextContent;
            string tsFilter = "";
            bool tbShow = true;

            while (StringFunctions.InStr(-1, sVersionText, "$Text,", false) > 0)
            {
                tbShow = true;
                // The loop always works on the first $Text placeholder still in the text.
                sPlaceholder = msGetPlaceholderValue(ref sVersionText, "Text");

                try
                {
                    sTextName = "";
                    sTopicName = "";
                    // The first part is the topic name and the second the text name; a value
                    // without a second part leaves sTextName empty through the catch.
                    sTopicName = StringFunctions.Split(sPlaceholder, ",")[0];
                    sTextName = StringFunctions.Split(sPlaceholder, ",")[1];
                }
                catch
                {
                }

                if (string.IsNullOrEmpty(sTopicName))
                    sVersionText = StringFunctions.Replace(sVersionText, "$Text," + sPlaceholder + "$", "", true);

                // The topic is found by exact name; the text row by topic, text name and language,
                // and from it CurrentVersion, Edition and NotEdition.
                int lTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopics", "TopicName=" + sTopicName.gs2Sql());
                tsFilter = "TopicID=" + lTopicID.ToString() + " AND TextName=" + sTextName.gs2Sql() + " AND LanguageID=" + sLanguageID.gs2Sql();
                lVersionID = DataMethods.glGetDBValue(oClientInfo, "CurrentVersion", "tdHelpTexts", tsFilter);
                sTextEdition = DataMethods.gsGetDBValue(oClientInfo, "Edition", "tdHelpTexts", tsFilter);
                sTextNotEdition = DataMethods.gsGetDBValue(oClientInfo, "NotEdition", "tdHelpTexts", tsFilter);

                // Same show rules as for links: a non-empty Edition list must match the user's
                // flags, and a NotEdition match hides the text when sEdition is given.
                if (!string.IsNullOrEmpty(sTextEdition) && !mbCheckEdition(oClientInfo, sTextEdition, sEdition))
                    tbShow = false;

                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, sTextNotEdition, sEdition))
                    tbShow = false;

                // A text without a current version (VersionID 0) finds no row and inserts empty
                // content.
                sTextContent = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdHelpTextVersions", "VersionID=" + lVersionID.ToString());

                //In der Vorschau eingebettete Texte hervorheben
                if (bPreview)
                    sTextContent = "<div style=\"background: yellow;\">" + sTextContent + "</div>";

                // The label lists the editions of the embedded text, found by the same filter; it
                // is added inside the DivHelpText block.
                sTextContent += gsGetEditionLabel(oClientInfo, "D", 0, DataMethods.glGetDBValue(oClientInfo, "TextID", "tdHelpTexts", tsFilter));
                sTextContent = "<div class=\"DivHelpText\">" + sTextContent + "</div>";

                if (tbShow)
                    sVersionText = StringFunctions.Replace(sVersionText, "$Text," + sPlaceholder + "$", sTextContent, true);
                else
                    sVersionText = StringFunctions.Replace(sVersionText, "$Text," + sPlaceholder + "$", string.Empty, true);

                // These calls use the embedded text's topic ID and work on the whole sVersionText,
                // not only on the inserted part.
                gReplaceInternalLink(oClientInfo, lTopicID, sLanguageID, ref sVersionText, sEdition, "");
                gReplaceDocuments(oClientInfo, lTopicID, sLanguageID, ref sVersionText);
                // The nested call handles the remaining $Text placeholders, including any the
                // inserted content brought in; the outer loop then checks the text again.
                gReplaceText(oClientInfo, sLanguageID, ref sVersionText, sEdition, bPreview);
            }
        }
        /// <summary>
        /// Erzeugt den Hinweis, in welchen Editionen ein Text bzw. Topic enthalten ist
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="lTopicID"></param>
        /// <param name="lTextID"></param>
        /// <returns></returns>
        private static string gsGetEditionLabel(ClientInfo oClientInfo, string sLanguageID, int lTopicID, int lTextID)
        {
            // Builds an "Enthalten in: ..." HTML note listing the descriptions of the editions
            // that contain a text or topic. The text's Edition list is preferred, the topic's is
            // used when the text has none, and with neither the result is an empty string.
            string tsLabel = "";
            string tsEdition = "";
            string tsEditionList = "";
            FastRecordset oFrs = null;

            if (lTextID > 0)
                tsEdition = DataMethods.gsGetDBValue(oClientInfo, "Edition", "tdHelpTexts", "TextID=" + lTextID.ToString());

            if (string.IsNullOrEmpty(tsEdition))
            {
                if (lTopicID > 0)
                    tsEdition = DataMethods.gsGetDBValue(oClientInfo, "Edition", "tdHelpTopics", "TopicID=" + lTopicID.ToString());
            }

            if (!string.IsNullOrEmpty(tsEdition))
            {
                // Example: Edition "STD;PRO" becomes an IN list of two SQL literals, and the
                // EditionDesc values found for them in the system data source are joined with
                // commas.
                foreach (string tsEditionName in tsEdition.Split(';'))
                {
                    if (!string.IsNullOrEmpty(tsEditionList))
                        tsEditionList += ",";
                    tsEditionList += tsEditionName.gs2Sql();
                }

                oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "EditionDesc", "tsNamedEditions", "EditionName IN (" + tsEditionList + ")", "", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                tsEdition = "";
                while (!oFrs.EOF)
                {
                    tsEdition = tsEdition + oFrs[0].sValue + ",";
                    oFrs.MoveNext();
                }
                oFrs.Close();

                // Removes the comma left after the last description.
                if (tsEdition.EndsWith(","))
                    tsEdition = tsEdition.Substring(0, tsEdition.Length - 1);

                // The caption is translated; the edition descriptions are inserted as stored.
                tsLabel = "<br /><div class=\"DivEditionInfo\">" + Dictionary.gsTranslate(oClientInfo, "Enthalten in") + ": " + tsEdition + "</div>";
            }

            return tsLabel;
        }
        /// <summary>
        /// Erzeugt die Linkliste eines Bereichs der Startseite
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTableType"></param>
        /// <returns></returns>
        private static string msGetStartPageTableHTML(ClientInfo oClientInfo, StartPageTableType lTableType)
        {
            // Builds the bullet list of active links for one start page section; the Type column
            // holds the integer value of StartPageTableType.
            FastString ofsHTML = new FastString();
            FastRecordset oFrs;
            string tsFilter = "Type=" + DataTypeFunctions.glCInt(lTableType).ToString();
            tsFilter = tsFilter.gsClauseAnd("InActive=0");
            // Two left joins supply the link description in the current language and in language
            // 'D'; the field list takes the current language's description when present, else 'D'.
            string tsTables = "tdHelpStartPageLinks PL LEFT JOIN tdHelpStartPageLinkDesc PLD ON PLD.LinkName=PL.LinkName AND PLD.LanguageID=" + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql() + " LEFT JOIN tdHelpStartPageLinkDesc PLDD ON PLDD.LinkName = PL.LinkName AND PLDD.LanguageID='D'";
            string tsFields = "ISNULL(PLD.LinkDesc, PLDD.LinkDesc), Link";
            string tsLink = "";
            string tsPlaceholder = "";
            string tsTopicName = "";
            int tlTopicID;

            oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, tsFields, tsTables, tsFilter, "", "");
            while (!oFrs.EOF)
            {
                // A link value starting with "$Link" opens a help topic inside the page; any other
                // value is opened in a new window with window.open.
                tsLink = oFrs[1].sValue;
                if (tsLink.StartsWith("$Link"))
                {
                    //Interner Link auf einen Topic
                    tsPlaceholder = msGetPlaceholderValue(ref tsLink, "Link");
                    try
                    {
                        tsTopicName = "";
                        tsTopicName = StringFunctions.Split(tsPlaceholder, ",")[0];
                    }
                    catch
                    {
                    }

                    // An empty topic name is removed from the link value; the label below is built
                    // regardless.
                    if (string.IsNullOrEmpty(tsTopicName))
                        tsLink = StringFunctions.Replace(tsLink, "$Link," + tsPlaceholder + "$", "", true);

                    // The topic is matched with LIKE; when no topic is found, ID 0 is passed to
                    // mOnLinkClick.
                    tlTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopics", "TopicName LIKE " + DataTools.gsStr2Sql(tsTopicName));
                    tsLink = "<label onclick=\"mOnLinkClick('" + tlTopicID.ToString().Trim() + "',true);\" class='lblStartPageTopTopic'>" + oFrs[0].sValue + "</label>";
                }
                else
                    tsLink = "<label onclick=\"window.open('" + tsLink + "','_blank');\" class='lblStartPageTopTopic'>" + oFrs[0].sValue + "</label>";

                ofsHTML.bAppend("<div class=\"divStartPageTopicDot\">&bull;</div>" + tsLink + "<br />");
                oFrs.MoveNext();
            }
            oFrs.Close();

            return ofsHTML.sString;
        }
        /// <summary>
        /// Erzeugt die Liste der meistaufgerufenen Topics für die Startseite
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        private static string msGetTopTopicTableHTML(ClientInfo oClientInfo)
        {
            // The five most-viewed active topics: rows of tdHelpTopicLog are counted per topic and
            // description, ordered by count descending, with the description falling back to
            // language 'D'. Example: log counts of 12, 9, 7, 7, 3 and 1 show the first five.
            FastString ofsHTML = new FastString();
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "TOP 5 ISNULL(HTD.TopicDesc, HTDD.TopicDesc), HTL.TopicID ",
                "tdHelpTopics HT  LEFT JOIN tdHelpTopicDesc HTD ON HT.TopicID=HTD.TopicID AND HTD.LanguageID=" + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql() + " LEFT JOIN tdHelpTopicDesc HTDD ON HT.TopicID=HTDD.TopicID AND HTDD.LanguageID='D'  INNER JOIN tdHelpTopicLog HTL ON HTL.TopicID=HT.TopicID",
                "HT.InActive=0", "HTL.TopicID, ISNULL(HTD.TopicDesc, HTDD.TopicDesc)", "COUNT(HTL.TopicID) desc");
            while (!oFrs.EOF)
            {
                // Descriptions are HTML-encoded before being placed in the label.
                ofsHTML.bAppend("<div class=\"divStartPageTopicDot\">&bull;</div> <label  onclick=\"mOnLinkClick('" + oFrs[1].lValue.ToString() + "',true);\"  class=\"lblStartPageTopTopic\">" + StringFunctions.gsEncodeStringHTML(oFrs[0].sValue) + "</label><br />");
                oFrs.MoveNext();
            }
            oFrs.Close();

            return ofsHTML.sString;
        }
        /// <summary>
        /// Erzeugt die Startseite der Onlinehilfe
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        public static string gsGetStartPage(ClientInfo oClientInfo)
        {
            // The start page is a fixed HTML table: a headline row, a row with the FAQ and
            // new-functions lists, a row with the most-viewed topics, and a bottom row with four
            // entry sections. Captions go through the translation dictionary except the headline.
            FastString ofsHTML = new FastString();

            ofsHTML.bAppend("<img src=\"OnlineHelpStartPicture.png\" class=\"imgBackground\"></img><table class=\"tblStartPage\" height=\"100%\" width=\"100%\">");
            //Kopfzeile
            ofsHTML.bAppend("<tr height=\"20%\">");
            ofsHTML.bAppend("<td class=\"tdStartPageHeadline\">");
            ofsHTML.bAppend("<label class=\"lblHeader\">Willkommen bei der dorrador Online Hilfe</label>");
            ofsHTML.bAppend("<br />");
            ofsHTML.bAppend("<label class=\"lblHeaderText\">" + Dictionary.gsTranslate(oClientInfo, "Alles was Sie wissen müssen, um mit dorrador Ihre Geschäftsprozesse zu optimieren") + "</label>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            //Erste Zeile: FAQ und neue Funktionen
            ofsHTML.bAppend("<tr height=\"40%\" >");
            ofsHTML.bAppend("<td class=\"tdStarPageRow1\" >");
            ofsHTML.bAppend("<table  width=\"100%\">");
            ofsHTML.bAppend("<tr height=\"35px\" style=\"vertical-align: top;\"><td width=\"30%\">");
            ofsHTML.bAppend("<label class=\"lblStartPageSubHeader\">" + Dictionary.gsTranslate(oClientInfo, "FAQ Top Ten") + "</label>");
            ofsHTML.bAppend("</td><td width=\"30%\">");
            ofsHTML.bAppend("<label  class=\"lblStartPageSubHeader\">" + Dictionary.gsTranslate(oClientInfo, "Top Ten Neue Software-Funktionen") + "</label>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td width=\"*\">");
            ofsHTML.bAppend("&nbsp;");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            ofsHTML.bAppend("<tr>");
            ofsHTML.bAppend("<td>");
            // Each list comes from msGetStartPageTableHTML with its section's StartPageTableType
            // value.
            ofsHTML.bAppend(msGetStartPageTableHTML(oClientInfo, StartPageTableType.FAQTopTen));
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td>");
            ofsHTML.bAppend(msGetStartPageTableHTML(oClientInfo, StartPageTableType.TopTenNewSoftware));
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            ofsHTML.bAppend("</table>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            //Zweite Zeile: meistaufgerufene Topics
            ofsHTML.bAppend("<tr height=\"25%\">");
            ofsHTML.bAppend("<td class=\"tdStarPageRow2\" >");
            ofsHTML.bAppend("<table  width=\"100%\">");
            ofsHTML.bAppend("<tr height=\"35px\" style=\"vertical-align: top;\"><td width=\"100%\">");
            ofsHTML.bAppend("<label class=\"lblStartPageSubHeader\">" + Dictionary.gsTranslate(oClientInfo, "Das interessierte auch andere Anwender") + "</label>");
            ofsHTML.bAppend("</td></tr>");
            // The most-viewed list is computed from tdHelpTopicLog, which gsGetHelpContent and
            // gsGetPartnerHelpContent fill.
            ofsHTML.bAppend("<tr><td>" + msGetTopTopicTableHTML(oClientInfo) + "</tr></td>");
            ofsHTML.bAppend("</table>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            //Dritte Zeile: Einstiegsbereiche
            ofsHTML.bAppend("<tr height=\"15%\">");
            ofsHTML.bAppend("<td class=\"tdStarPageRow3\" >");
            ofsHTML.bAppend("<table style=\"background-color: white;\" width=\"100%\">");
            ofsHTML.bAppend("<tr height=\"35px\" style=\"vertical-align: top;\">");
            ofsHTML.bAppend("<td width=\"25%\">");
            ofsHTML.bAppend("<label class=\"lblStartPageBottomRowHeader\">" + Dictionary.gsTranslate(oClientInfo, "Erste Schritte in der dorrador") + "</label>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td width=\"25%\">");
            ofsHTML.bAppend("<label class=\"lblStartPageBottomRowHeader\">" + Dictionary.gsTranslate(oClientInfo, "Konfiguration") + "</label>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td width=\"25%\">");
            ofsHTML.bAppend("<label class=\"lblStartPageBottomRowHeader\">" + Dictionary.gsTranslate(oClientInfo, "Tägliche Arbeit") + "</label>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td width=\"25%\">");
            ofsHTML.bAppend("<label class=\"lblStartPageBottomRowHeader\">" + Dictionary.gsTranslate(oClientInfo, "Weitere Hilfen") + "</label>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</td></tr>");
            ofsHTML.bAppend("<tr>");
            ofsHTML.bAppend("<td>");
            // The four bottom sections use the StartPageTableType values 3 to 6 in the order of
            // their column captions.
            ofsHTML.bAppend(msGetStartPageTableHTML(oClientInfo, StartPageTableType.FirstStepsInDorrador));
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td>");
            ofsHTML.bAppend(msGetStartPageTableHTML(oClientInfo, StartPageTableType.Configuration));
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td>");
            ofsHTML.bAppend(msGetStartPageTableHTML(oClientInfo, StartPageTableType.DayliWork));
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("<td>");
            ofsHTML.bAppend(msGetStartPageTableHTML(oClientInfo, StartPageTableType.AdditionalHelp));
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            ofsHTML.bAppend("</table>");
            ofsHTML.bAppend("</td>");
            ofsHTML.bAppend("</tr>");
            ofsHTML.bAppend("</table>");

            return ofsHTML.sString;
        }
        /// <summary>
        /// Prüft, ob eine der angegebenen Hilfe-Editionen in den Editionsflags des Benutzers enthalten ist
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sHelpEditionName"></param>
        /// <param name="sUserEditionFlags"></param>
        /// <returns></returns>
        private static bool mbCheckEdition(ClientInfo oClientInfo, string sHelpEditionName, string sUserEditionFlags)
        {
            // Returns true when any ";"-separated edition name in sHelpEditionName maps to Edition
            // flags in tsNamedEditions that Editions.gbCheckEdition accepts for sUserEditionFlags.
            // The first match ends the check: for "STD;PRO", PRO is only looked up when STD does
            // not match.
            string tsEdition = string.Empty;
            string[] tpsEditionNames = sHelpEditionName.Split(';');
            bool tbResult = false;

            foreach (string tsEditionName in tpsEditionNames)
            {
                // Edition definitions are read from the system data source, not from the help
                // data.
                tsEdition = DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsNamedEditions", "EditionName=" + tsEditionName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                tbResult = Editions.gbCheckEdition(oClientInfo, sUserEditionFlags, tsEdition);
                if (tbResult)
                    return true;
            }

            return false;
        }
        /// <summary>
        /// Liefert den Hilfeinhalt für einen Fensternamen. Ohne aktiven Topic wird die Startseite geliefert.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sWindowName"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpContent(ClientInfo oClientInfo, string sWindowName, string sEdition)
        {
            // Maps a window name to its help topic. A missing mapping or an inactive topic becomes
            // -1, which the topic overload answers with the start page.
            int tlTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopicWindows", "WindowName=" + sWindowName.gs2Sql());
            // When the topic row is missing, InActive is read as false.
            if (tlTopicID == 0 || DataMethods.gbGetDBValue(oClientInfo, "InActive", "tdHelpTopics", "TopicID=" + tlTopicID.ToString(), false))
                tlTopicID = -1;

            return gsGetHelpContent(oClientInfo, tlTopicID, sEdition);
        }
        /// <summary>
        /// Liefert den Partner-Hilfeinhalt für einen Fensternamen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sWindowName"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetPartnerHelpContent(ClientInfo oClientInfo, string sWindowName, string sEdition)
        {
            // Unlike gsGetHelpContent, an unmapped window returns an empty string, not the start
            // page.
            int tlTopicID = DataMethods.glGetDBValue(oClientInfo, "TopicID", "tdHelpTopicWindows", "WindowName=" + sWindowName.gs2Sql());
            if (!(tlTopicID > 0))
                return string.Empty;

            return gsGetPartnerHelpContent(oClientInfo, tlTopicID, sEdition);
        }
        /// <summary>
        /// Liefert den Partner-Hilfeinhalt eines Topics
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetPartnerHelpContent(ClientInfo oClientInfo, int lTopicID, string sEdition)
        {
            // Builds a topic's help content like gsGetHelpContent, without the start page and
            // without links to subtopics: texts in the current or a fallback language, filtered by
            // edition, expanded and concatenated. The call is logged and the result starts with a
            // hidden input holding the TopicID.
            string tsTextContent = "";
            FastString ofsContent = new FastString();
            int tlVersionID;
            FastRecordset oFrs = null;
            string tsLanguageID = oClientInfo.oClientProperties.sCurrentLanguage;
            List<string> tpsLanguagesTried = new List<string>();
            bool tbSearchLanguage = true;

            //Texte in der aktuellen Sprache bzw. in den Alternativsprachen suchen
            while (tbSearchLanguage)
            {
                // Texts are queried in the current language; if there are none, the alternative
                // language is tried ("D" when unmapped), and the search stops when an alternative
                // repeats. Example: "E" without texts, then "D" without texts, then "D" again
                // stops with an empty recordset, so no text is shown.
                oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "CurrentVersion, TextId, Edition, NotEdition", "tdHelpTexts", "LanguageID=" + tsLanguageID.gs2Sql() + " AND TopicID=" + lTopicID.gs2Sql(), "", "ShowIndex");
                if (!oFrs.EOF)
                    tbSearchLanguage = false;
                else
                {
                    tsLanguageID = gsGetAlternativeLanguageID(oClientInfo, tsLanguageID);
                    if (!tpsLanguagesTried.Contains(tsLanguageID))
                        tpsLanguagesTried.Add(tsLanguageID);
                    else
                        tbSearchLanguage = false;
                }
            }

            string tsEdition, tsNotEdition;
            // Texts are processed in ShowIndex order; those excluded by edition rules are skipped.
            while (!oFrs.EOF)
            {
                tsEdition = oFrs[2].sValue;
                tsNotEdition = oFrs[3].sValue;
                if (!string.IsNullOrEmpty(tsEdition) && !mbCheckEdition(oClientInfo, tsEdition, sEdition))
                {
                    oFrs.MoveNext();
                    continue;
                }
                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, tsNotEdition, sEdition))
                {
                    oFrs.MoveNext();
                    continue;
                }

                tlVersionID = oFrs[0].lValue;
                tsTextContent = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdHelpTextVersions", "VersionID=" + tlVersionID.ToString());
                // Documents, then links, then embedded texts are expanded, using the language in
                // which the texts were found.
                gReplaceDocuments(oClientInfo, lTopicID, tsLanguageID, ref tsTextContent);
                gReplaceInternalLink(oClientInfo, lTopicID, tsLanguageID, ref tsTextContent, sEdition, "");
                gReplaceText(oClientInfo, tsLanguageID, ref tsTextContent, sEdition, false);
                // Each text gets its own edition label and DivHelpText block.
                tsTextContent += gsGetEditionLabel(oClientInfo, tsLanguageID, lTopicID, oFrs[1].lValue);
                tsTextContent = "<div class=\"DivHelpText\">" + tsTextContent + "</div>";
                ofsContent.bAppend(tsTextContent);

                oFrs.MoveNext();
            }
            oFrs.Close();

            // The access is logged even when no text passed the filters.
            mbWriteHelpLog(oClientInfo, lTopicID);

            string tsResult = ofsContent.sString;
            tsResult = msReplaceCRLFwithBR(tsResult);
            // The hidden input lets page scripts read which topic is shown.
            tsResult = "<input id=\"hiddenTopicID\" name=\"hiddenTopicID\" type=\"hidden\" value=\"" + lTopicID.ToString() + "\" />" + tsResult;

            return tsResult;
        }
        /// <summary>
        /// Liefert die Bezeichnung eines Topics in der angegebenen Sprache
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sLanguage"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpTopicDesc(ClientInfo oClientInfo, string sLanguage, int lTopicID, string sEdition)
        {
            // Returns the topic description in one language without any fallback; the result is
            // empty when no row exists.
            return DataMethods.gsGetDBValue(oClientInfo, "TopicDesc", "tdHelpTopicDesc", "TopicID=" + lTopicID.ToString() + " AND LanguageID=" + sLanguage.gs2Sql());
        }
        /// <summary>
        /// Liefert den Hilfeinhalt eines Topics inkl. der Links auf die Untertopics. Bei TopicID -1 wird die Startseite geliefert.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpContent(ClientInfo oClientInfo, int lTopicID, string sEdition)
        {
            // -1 is the value gsGetHelpContent(window) uses for an unknown or inactive topic, and
            // it yields the start page.
            if (lTopicID == -1)
                return gsGetStartPage(oClientInfo);

            string tsTextContent = "";
            FastString ofsContent = new FastString();
            int tlVersionID;
            FastRecordset oFrs = null;
            string tsLanguageID = oClientInfo.oClientProperties.sCurrentLanguage;
            List<string> tpsLanguagesTried = new List<string>();
            bool tbSearchLanguage = true;

            //Texte in der aktuellen Sprache bzw. in den Alternativsprachen suchen
            while (tbSearchLanguage)
            {
                // Same language search as gsGetPartnerHelpContent: current language, then
                // alternatives until one repeats.
                oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "CurrentVersion, TextId, Edition, NotEdition", "tdHelpTexts", "LanguageID=" + tsLanguageID.gs2Sql() + " AND TopicID=" + lTopicID.gs2Sql(), "", "ShowIndex");
                if (!oFrs.EOF)
                    tbSearchLanguage = false;
                else
                {
                    tsLanguageID = gsGetAlternativeLanguageID(oClientInfo, tsLanguageID);
                    if (!tpsLanguagesTried.Contains(tsLanguageID))
                        tpsLanguagesTried.Add(tsLanguageID);
                    else
                        tbSearchLanguage = false;
                }
            }

            string tsEdition, tsNotEdition;
            while (!oFrs.EOF)
            {
                tsEdition = oFrs[2].sValue;
                tsNotEdition = oFrs[3].sValue;
                if (!string.IsNullOrEmpty(tsEdition) && !mbCheckEdition(oClientInfo, tsEdition, sEdition))
                {
                    oFrs.MoveNext();
                    continue;
                }
                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, tsNotEdition, sEdition))
                {
                    oFrs.MoveNext();
                    continue;
                }

                tlVersionID = oFrs[0].lValue;
                tsTextContent = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdHelpTextVersions", "VersionID=" + tlVersionID.ToString());
                gReplaceDocuments(oClientInfo, lTopicID, tsLanguageID, ref tsTextContent);
                gReplaceInternalLink(oClientInfo, lTopicID, tsLanguageID, ref tsTextContent, sEdition, "");
                gReplaceText(oClientInfo, tsLanguageID, ref tsTextContent, sEdition, false);
                tsTextContent += gsGetEditionLabel(oClientInfo, tsLanguageID, lTopicID, oFrs[1].lValue);
                tsTextContent = "<div class=\"DivHelpText\">" + tsTextContent + "</div>";
                ofsContent.bAppend(tsTextContent);

                oFrs.MoveNext();
            }
            oFrs.Close();

            //Links auf die aktiven Untertopics anhängen
            string tsResult;
            string tsSubTopicLink;
            // Active direct children, without a sort expression. Each becomes a $Link placeholder
            // run through gReplaceInternalLink with class TopicSubMenuLinks, so edition rules
            // apply and an excluded child contributes an empty string.
            FastRecordset oFrsSubTopics = DataMethods.gfrsGetFastRecordset(oClientInfo, "TopicName", "tdHelpTopics", "InActive=0 AND ParentTopic=" + lTopicID.ToString(), "", "");
            bool tbHasSubTopics = false;
            // The heading block opens when at least one active child exists, before edition rules
            // are applied to the individual links.
            if (!oFrsSubTopics.EOF)
            {
                tbHasSubTopics = true;
                ofsContent.bAppend("<DIV CLASS=\"MoreTopicLinks\">");
                ofsContent.bAppend(Dictionary.gsTranslate(oClientInfo, "Mehr zu diesem Thema") + "<br /><br />");
            }
            while (!oFrsSubTopics.EOF)
            {
                tsSubTopicLink = "$Link," + oFrsSubTopics[0].sValue + "$";
                // Subtopic links use the client's current language, not the fallback language the
                // texts may have been found in.
                gReplaceInternalLink(oClientInfo, lTopicID, oClientInfo.oClientProperties.sCurrentLanguage, ref tsSubTopicLink, sEdition, "TopicSubMenuLinks");
                ofsContent.bAppend(tsSubTopicLink);
                oFrsSubTopics.MoveNext();
            }
            oFrsSubTopics.Close();

            if (tbHasSubTopics)
                ofsContent.bAppend("</DIV>");

            // Every call writes one log row, which feeds the most-viewed list on the start page.
            mbWriteHelpLog(oClientInfo, lTopicID);

            tsResult = ofsContent.sString;
            tsResult = msReplaceCRLFwithBR(tsResult);
            tsResult = "<input id=\"hiddenTopicID\" name=\"hiddenTopicID\" type=\"hidden\" value=\"" + lTopicID.ToString() + "\" />" + tsResult;

            return tsResult;
        }
        /// <summary>
        /// Protokolliert den Aufruf eines Topics
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicID"></param>
        /// <returns></returns>
        private static bool mbWriteHelpLog(ClientInfo oClientInfo, int lTopicID)
        {
            // Inserts one row into tdHelpTopicLog with a new LogID, the TopicID and the current
            // time. Returns true only when exactly one row was inserted.
            string tsFields = "LogID, TopicID, LogDate";
            string tsValues = RecordID.glGetNextRecordID(oClientInfo, "tdHelpTopicLog").ToString();
            tsValues = tsValues + "," + lTopicID.ToString();
            tsValues = tsValues + "," + DateTime.Now.gs2Sql(true);

            if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdHelpTopicLog (" + tsFields + ") VALUES (" + tsValues + ")") == 1)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Entfernt alle Platzhalter aus dem Text
        /// </summary>
        /// <param name="sText"></param>
        private static void msRemovePlaceHolders(ref string sText)
        {
            // Removes every $...$ span including both dollar signs, e.g. "a $Img,x$ b" becomes "a
            // b". For a "$" without a closing one, lEnde becomes 0, so the length is positive only
            // when that "$" is the first character: it alone is removed then, otherwise the method
            // returns and leaves the rest unchanged.
            while (StringFunctions.InStr(-1, sText, "$", true) > 0)
            {
                //find starting tag
                int lStart = sText.IndexOf("$");
                //find the ending tag
                int lEnde = sText.IndexOf("$", lStart + 1);
                //Wenn der Endtag nicht gefunden wird dann aus dem vorhandenen Tag alles enfernen. Z.B. den Tag $Block mit Attributen $Block(fdasfasdfdsaf)
                if (lEnde < 0)
                    lEnde = 0;

                // With a closing "$" the length covers both dollar signs and the text between
                // them.
                if ((lEnde - lStart + 1) > 0)
                    sText = sText.Remove(lStart, lEnde - lStart + 1);
                else
                    return;

            }
        }
        /// <summary>
        /// Entfernt alle HTNL Befehle aus dem Text
        /// </summary>
        /// <param name="sText"></param>
        private static void msRemoveHTMLTags(ref string sText)
        {
            // Removes every <...> tag including the brackets, e.g. "<b>Kunde</b>" becomes "Kunde".
            // A "<" without a following ">" stops the method, except at the very first character,
            // where only that "<" is removed.
            while (StringFunctions.InStr(-1, sText, "<", true) > 0)
            {
                //find starting tag
                int lStart = sText.IndexOf("<");
                //find the ending tag
                int lEnde = sText.IndexOf(">", lStart);
                //Wenn der Endtag nicht gefunden wird dann aus dem vorhandenen Tag alles enfernen. Z.B. den Tag $Block mit Attributen $Block(fdasfasdfdsaf)
                if (lEnde < 0)
                    lEnde = 0;

                if ((lEnde - lStart + 1) > 0)
                    sText = sText.Remove(lStart, lEnde - lStart + 1);
                else
                    return;

            }
        }
        /// <summary>
        /// Kürzt den SearchResult für die FulltextSearch auf 50 Zeichen vor und nach dem Suchwort
        /// </summary>
        /// <param name="sSearchText"></param>
        /// <param name="sText"></param>
        private static void msCutofResult(string sSearchText, ref string sText)
        {
            // Replaces sText with snippets around every case-insensitive hit of each
            // space-separated word: up to 50 characters before, the word, up to 50 after, each
            // followed by " [...] ". Example: a 5-letter word at index 120 of a 400-character text
            // gives the substring starting at 70 with length 105. No hit leaves an empty string.
            FastString ofsCutOffText = new FastString();
            // Spaces are trimmed at both ends before splitting; empty entries from doubled spaces
            // are skipped below.
            string[] tpsSearchText = sSearchText.TrimStart(' ').TrimEnd(' ').Split(' ');

            foreach (string tpsSearchTextSingle in tpsSearchText)
            {
                if (string.IsNullOrEmpty(tpsSearchTextSingle))
                    continue;

                int tIndex = 0;
                bool bSearch = true;
                while (bSearch)
                {
                    tIndex = sText.IndexOf(tpsSearchTextSingle, tIndex, StringComparison.OrdinalIgnoreCase);
                    if (tIndex == -1)
                    {
                        bSearch = false;
                    }
                    else
                    {
                        int tStart = tIndex - 50;
                        int tEnde = tIndex + tpsSearchTextSingle.Length + 50;
                        // Start and end are clamped to the text, so hits near the edges give
                        // shorter snippets.
                        if (tStart < 0)
                            tStart = 0;
                        if (tEnde > sText.Length - 1)
                            tEnde = sText.Length - 1;

                        ofsCutOffText.bAppend(sText.Substring(tStart, tEnde - tStart));
                        ofsCutOffText.bAppend(" [...] ");

                        // The next search starts right after this hit, so hits within 50
                        // characters of each other produce overlapping snippets.
                        tIndex = tIndex + tpsSearchTextSingle.Length;
                    }

                }
            }
            sText = ofsCutOffText.sString;
        }
        /// <summary>
        /// Ermittelt für die übergebene ID eine alternative 
        /// </summary>
        /// <param name="sLanguageID"></param>
        /// <returns></returns>
        public static string gsGetAlternativeLanguageID(ClientInfo oClientInfo, string sLanguageID)
        {
            //Alternativsprachen laden
            mLoadDictionaryAlternativeLanguages(oClientInfo);

            // A language without a mapping falls back to "D".
            if (moDictionaryAlternativeLanguges.ContainsKey(sLanguageID))
                return moDictionaryAlternativeLanguges[sLanguageID];
            else
                return "D";
        }
        /// <summary>
        /// Lädt das Wörterbuch für die Alternativsprachen.
        /// </summary>
        /// <param name="oClientInfo"></param>
        private static void mLoadDictionaryAlternativeLanguages(ClientInfo oClientInfo)
        {
            FastRecordset FrsDic;
            int tlAlternativeLanguagesLoaded;

            // The map is rebuilt when this client's value "HelpAlternativeLanguagesLoaded" is not
            // -1 or the map does not exist yet. The flag is per client but the map is static, so a
            // rebuild for one client replaces the map every client reads.
            tlAlternativeLanguagesLoaded = ClientValues.glGetClientValue(oClientInfo, "HelpAlternativeLanguagesLoaded", 0);
            if (tlAlternativeLanguagesLoaded != -1 || moDictionaryAlternativeLanguges == null)
            {
                FrsDic = DataMethods.gfrsGetFastRecordset(oClientInfo, "LanguageID, AlternativeLanguageID", "tdHelpAlternativeLanguages");
                Dictionary<string, string> toDictionary = new Dictionary<string, string>();

                // The flag is set to -1 before the rows are read, so later calls for the same
                // client reuse the map.
                ClientValues.gbSetClientValue(oClientInfo, "HelpAlternativeLanguagesLoaded", "-1");
                while (FrsDic.EOF == false)
                {
                    // Dictionary.Add throws on a repeated key, so each LanguageID may appear only
                    // once in tdHelpAlternativeLanguages.
                    toDictionary.Add(FrsDic[0].sValue, FrsDic[1].sValue);
                    FrsDic.MoveNext();
                }
                FrsDic.Close();
                // The finished dictionary is assigned at the end, so readers see either the old
                // map or the complete new one.
                moDictionaryAlternativeLanguges = toDictionary;
            }
        }
        /// <summary>
        /// Suchergebnis makrieren CVS-WEBA-xx
        /// </summary>
        /// <param name="sSearchText"></param>
        /// <param name="sText"></param>
        private static void msMarkSearchResultText(string sSearchText, ref string sText)
        {
            // Wraps every case-insensitive hit of each space-separated word in a
            // DivSearchResultMarker div, one word after another.
            string[] tpsSearchText = sSearchText.TrimStart(' ').TrimEnd(' ').Split(' ');
            string sStart = "<div class=\"DivSearchResultMarker\">";
            string sEnd = "</div>";
            int tIndex;
            bool bSearch;
            // The opening tag has 35 characters and the closing tag 6, so this is 41.
            int tIndexAdder = sEnd.Length + sStart.Length;

            foreach (string tpsSearchTextSingle in tpsSearchText)
            {
                if (string.IsNullOrEmpty(tpsSearchTextSingle))
                    continue;

                bSearch = true;
                tIndex = 0;
                while (bSearch)
                {
                    tIndex = sText.IndexOf(tpsSearchTextSingle, tIndex, StringComparison.OrdinalIgnoreCase);
                    if (tIndex > -1)
                    {
                        sText = sText.Insert(tIndex, sStart);
                        // Example: "Kunde" found at 10: the opening tag goes in at 10, the word
                        // moves to 45 and the closing tag goes in at 50. The next search starts at
                        // 10 + 41 + 5 = 56, just past "</div>".
                        sText = sText.Insert(tIndex + sStart.Length + tpsSearchTextSingle.Length, sEnd);

                        tIndex = tIndex + tIndexAdder + tpsSearchTextSingle.Length;
                    }
                    else
                    {
                        bSearch = false;
                    }

                }
            }
        }
        #endregion

        #region HelpCalls
        /// <summary>
        /// Gibt die Suchergebnisse für die Volltextsuche im Help zurück. CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sSearchText"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetFullTextSearchResults(ClientInfo oClientInfo, string sSearchText, string sEdition)
        {
            // Full-text search: finds texts whose current version in the current language contains
            // every search word and returns an HTML list of their topics with marked snippets.
            // Empty input returns an empty string.
            string sHTMLCode = "";
            if (string.IsNullOrEmpty(sSearchText))
                return sHTMLCode;

            string tsTopicDesc;
            string tsTextContent;
            string tsSQLBase;
            string tsFilter;
            string tsSearchText;
            string tsTopicEdition;
            string tsTopicNotEdition;
            string tsTextEdition;
            string tsTextNotEdition;

            string[] tpsSearchText = sSearchText.TrimStart(' ').TrimEnd(' ').Split(' ');

            // Each row joins a topic, its description, one of its texts and that text's current
            // version.
            tsSQLBase = "tdHelpTopics HT INNER JOIN tdHelpTopicDesc HTD ON HTD.TopicID=HT.TopicID "
                + "INNER JOIN tdHelpTexts  HText on HText.TopicID = ht.TopicID "
                + "INNER JOIN tdHelpTextVersions HTV on HTV.VersionID = HText.CurrentVersion ";

            // Topic and text must both be active, and both text and description must be in the
            // client's current language.
            tsFilter = "HText.InActive=0 AND HT.InActive=0";
            tsFilter = tsFilter.gsClauseAnd("HText.LanguageID=" + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql());
            tsFilter = tsFilter.gsClauseAnd("HTD.LanguageID=" + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql());
            foreach (string tpsSearchTextSingle in tpsSearchText)
            {
                // Each word becomes a LIKE pattern "%word%" with "*" turned into "%", and all
                // patterns are ANDed. Example: "Kunde anl*gen" gives "%Kunde%" and "%anl%gen%". An
                // empty word from doubled spaces becomes "%%", which matches any content.
                tsSearchText = "%" + tpsSearchTextSingle + "%";
                tsSearchText = tsSearchText.Replace("*", "%");
                tsSearchText = tsSearchText.gs2Sql();
                tsFilter = tsFilter.gsClauseAnd("HTV.TextContent like " + tsSearchText);
            }

            // Results are sorted by topic description.
            Recordset tRs = DataMethods.grsGetDBRecordset(oClientInfo, "HT.TopicID, HTD.TopicDesc, HTV.TextContent, HText.Edition as TextEdition, HText.NotEdition as TextNotEdition, HT.Edition as TopicEdition, HT.NotEdition as TopicNotEdition, HT.ParentTopic"
                        , tsSQLBase, tsFilter, "", "HTD.TopicDesc");

            while (!tRs.EOF)
            {
                // Topics below an inactive ancestor are skipped, since the SQL filter only checks
                // the topic's own InActive.
                if (mbIsAnyParentInactive(oClientInfo, tRs["ParentTopic"].lValue))
                {
                    tRs.MoveNext();
                    continue;
                }
                tsTopicDesc = tRs[1].sValue;
                tsTextContent = tRs[2].sValue;
                tsTopicEdition = tRs["TopicEdition"].sValue;
                tsTopicNotEdition = tRs["TopicNotEdition"].sValue;

                tsTextEdition = tRs["TextEdition"].sValue;
                tsTextNotEdition = tRs["TextNotEdition"].sValue;
                // Edition rules are applied to the topic first, then to the text; either one
                // excluding it skips the row.
                if (!string.IsNullOrEmpty(tsTopicEdition) && !mbCheckEdition(oClientInfo, tsTopicEdition, sEdition))
                {
                    tRs.MoveNext();
                    continue;
                }
                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, tsTopicNotEdition, sEdition))
                {
                    tRs.MoveNext();
                    continue;
                }

                if (!string.IsNullOrEmpty(tsTextEdition) && !mbCheckEdition(oClientInfo, tsTextEdition, sEdition))
                {
                    tRs.MoveNext();
                    continue;
                }
                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, tsTextNotEdition, sEdition))
                {
                    tRs.MoveNext();
                    continue;
                }

                tsTopicDesc = "<div class=\"DivSearchResultLink\">" + tsTopicDesc + "</div>";
                // Tags and placeholders are stripped before cutting snippets, and markers are
                // added last, so snippet lengths count plain text and the markers survive.
                msRemoveHTMLTags(ref tsTextContent);
                msRemovePlaceHolders(ref tsTextContent);
                msCutofResult(sSearchText, ref tsTextContent);
                msMarkSearchResultText(sSearchText, ref tsTextContent);

                // Each matching text produces one clickable block calling mOnLinkClick, so a topic
                // with two matching texts appears twice.
                sHTMLCode = sHTMLCode + "<div style=\"background-color: #DDDDDD;font-size: 10pt;\" onclick=\"mOnLinkClick('" + tRs[0].lValue.ToString().Trim() + "');\">" + tsTopicDesc + "<br />";
                sHTMLCode = sHTMLCode + tsTextContent;
                sHTMLCode = sHTMLCode + "</div><br />";


                tRs.MoveNext();
            }
            tRs.Close();

            return sHTMLCode;
        }
        /// <summary>
        /// Gibt die Suchergebnisse für die Schnellsuche im Help zurück. CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sSearchText"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetSearchResults(ClientInfo oClientInfo, string sSearchText, string sEdition)
        {
            // Quick search over topic descriptions, CompleteTree paths and keywords in the current
            // language, returning clickable topic entries with their ancestor path. Empty input
            // returns an empty string.
            string sHTMLCode = "";
            if (string.IsNullOrEmpty(sSearchText))
                return sHTMLCode;

            string tsTopicDesc;
            string tsSQLBase;
            string tsFilter;
            string[] tpsSearchText = sSearchText.TrimStart(' ').TrimEnd(' ').Split(' ');
            string tsSearchText;
            string tsFilterGroupBase = string.Empty;
            string tsFilterKeywordBase = string.Empty;
            string tsFilterDescBase = string.Empty;
            string tsEdition;
            string tsNotEdition;

            tsSQLBase = "tdHelpTopics HT INNER JOIN tdHelpTopicDesc HTD ON HTD.TopicID=HT.TopicID ";

            tsFilter = "HT.InActive=0 AND LanguageID=" + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql();
            foreach (string tpsSearchTextSingle in tpsSearchText)
            {
                // Words shorter than two characters are ignored.
                if (tpsSearchTextSingle.Length < 2)
                {
                    continue;
                }

                tsSearchText = "%" + tpsSearchTextSingle + "%";
                tsSearchText = tsSearchText.Replace("*", "%");
                tsSearchText = tsSearchText.gs2Sql();

                // CompleteTree and Keywords must contain every word, while the description needs
                // to contain only one of them.
                tsFilterGroupBase = tsFilterGroupBase.gsClauseAnd("HTD.CompleteTree LIKE " + tsSearchText);
                tsFilterKeywordBase = tsFilterKeywordBase.gsClauseAnd("HTD.Keywords LIKE  " + tsSearchText);
                tsFilterDescBase = tsFilterDescBase.gsClauseOr("HTD.TopicDesc LIKE " + tsSearchText);
            }
            //Aktuellen Filter um die tsFilterBase ergänzen
            if (string.IsNullOrEmpty(tsFilterGroupBase))
                tsFilter = "1=2";
            else
                tsFilter = tsFilter + " AND (((" + tsFilterDescBase + ") AND (" + tsFilterGroupBase + ")) OR (" + tsFilterKeywordBase + "))";

            // The filter is (description matches any word AND CompleteTree matches all words) OR
            // keywords match all words. Example: "Kunde anlegen" finds a topic "Kunde anlegen"
            // under "Stammdaten" because its CompleteTree contains both words. With no word of two
            // or more characters, the filter "1=2" returns no rows.
            Recordset tRs = DataMethods.grsGetDBRecordset(oClientInfo, "HTD.TopicDesc, HT.TopicID, HT.Edition, HT.NotEdition, HT.ParentTopic", tsSQLBase, tsFilter, "", "HTD.TopicDesc");
            while (!tRs.EOF)
            {
                // Topics below an inactive ancestor are skipped.
                if (mbIsAnyParentInactive(oClientInfo, tRs["ParentTopic"].lValue))
                {
                    tRs.MoveNext();
                    continue;
                }
                tsEdition = tRs["Edition"].sValue;
                tsNotEdition = tRs["NotEdition"].sValue;
                // Same edition rules as the other display methods, applied to the topic only.
                if (!string.IsNullOrEmpty(tsEdition) && !mbCheckEdition(oClientInfo, tsEdition, sEdition))
                {
                    tRs.MoveNext();
                    continue;
                }
                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, tsNotEdition, sEdition))
                {
                    tRs.MoveNext();
                    continue;
                }

                tsTopicDesc = tRs[0].sValue;
                // Search words are highlighted inside the description.
                msMarkSearchResultText(sSearchText, ref tsTopicDesc);

                sHTMLCode = sHTMLCode + "<div Class=\"DivSearchResultLink\" onclick=\"mOnLinkClick('" + tRs[1].lValue.ToString().Trim() + "');\">" + tsTopicDesc + "</div>";//'TheTopic' 
                // A grey line under each result shows the ancestor path joined with " / ", e.g.
                // "Stammdaten / Kunden".
                sHTMLCode = sHTMLCode + "<label style='color: #777; font-size: 8pt;'>" + msGetParentHirachiDescs(oClientInfo, tRs[1].lValue, oClientInfo.oClientProperties.sCurrentLanguage, " / ") + "</label>";
                sHTMLCode = sHTMLCode + "<br>";
                sHTMLCode = sHTMLCode + "<br>";

                tRs.MoveNext();
            }
            tRs.Close();

            return sHTMLCode;
        }
        /// <summary>
        /// prüft, ob der angegebene Topic oder dessen Parent inaktiv sind.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lTopicParentID"></param>
        /// <returns></returns>
        private static bool mbIsAnyParentInactive(ClientInfo oClientInfo, int lTopicParentID)
        {
            // Walks up from lTopicParentID: true when that topic or any ancestor has InActive set,
            // false when a topic with parent 0 or a missing row is reached. Callers pass the
            // parent ID because their SQL already filtered the topic's own flag.
            FastRecordset Frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "InActive, ParentTopic", "tdHelpTopics", "TopicID=" + lTopicParentID.ToString());
            //Kein Eintrag gefunden -> false, weil es nicht inaktiv ist
            if (Frs.EOF)
                return false;
            //Eintrag ist inaktiv -> true
            else if (Frs[0].bValue == true)
                return true;
            //Eintrag gefunden, ist aber aktiv. Prüfen, ob Parent inaktiv ist
            else
            {
                //Wenn parent Topic = 0 -> kein Parent -> false
                if (Frs[1].lValue == 0)
                    return false;
                //Wenn Parent Topic vorhanden -> Aufruf in den Parent nach dessen Status
                else 
                    return mbIsAnyParentInactive(oClientInfo, Frs[1].lValue);
            }
        }
        /// <summary>
        /// Baut für die Topic Tree Darstellung ein rekursive Einbettung auf
        /// </summary>
        /// <param name="oLIstItems"></param>
        /// <param name="lTopicParent"></param>
        /// <param name="ofsTree"></param>
        private static void mBuildTopicTree(ref List<TreeData> oLIstItems, int lTopicParent, ref FastString ofsTree)
        {
            // Appends one TreeViewNode per child of lTopicParent, in list order, which is
            // TopicIndex order from the caller, and recurses so children nest inside their parent.
            // Only topics reachable from the start parent are written, so a topic whose parent was
            // filtered out is omitted with its whole subtree.
            var oChildren = from oItem in oLIstItems
                            where oItem.lTopicParentID == lTopicParent
                            select oItem;

            foreach (TreeData oTemp in oChildren)
            {
                ofsTree.bAppend("<TreeViewNode>");

                ofsTree.bAppend("<ID>" + oTemp.lTopicID.ToString() + "</ID>");
                // Only the description is XML-encoded; ID, window names and direct call name are
                // written as they are.
                ofsTree.bAppend("<Text>" + XmlFunctions.gsXMLEncode(oTemp.sTopicDesc) + "</Text>");
                ofsTree.bAppend("<Data>" + oTemp.sWindowNames + "</Data>");
                ofsTree.bAppend("<DirectCallName>" + oTemp.sDirectCallName + "</DirectCallName>");

                mBuildTopicTree(ref oLIstItems, oTemp.lTopicID, ref ofsTree);
                ofsTree.bAppend("</TreeViewNode>");
            }
        }
        /// <summary>
        /// holt die Bezeichnung des Help Topic aus der alternativen Sprache
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sOriginLanguageID"></param>
        /// <param name="lTopicID"></param>
        /// <returns></returns>
        private static string msGetAlternativeLanguageTopicDesc(ClientInfo oClientInfo, string sOriginLanguageID, int lTopicID)
        {
            // Follows the alternative-language chain from sOriginLanguageID until a description is
            // found; the origin language itself is not queried. If a language comes up a second
            // time, the topic's TopicName is returned. Example: "E" leads to "D" without a
            // description, then "D" again, so TopicName is returned.
            string tsTopicDesc = null;
            List<string> tpsLangaugeAlreadyFound = new List<string>();
            string tsLanguageID = sOriginLanguageID;

            while (string.IsNullOrEmpty(tsTopicDesc))
            {
                tsLanguageID = HelpTools.gsGetAlternativeLanguageID(oClientInfo, tsLanguageID);
                if (tpsLangaugeAlreadyFound.Contains(tsLanguageID))
                    return DataMethods.gsGetDBValue(oClientInfo, "TopicName", "tdHelpTopics", "TopicID=" + lTopicID.ToString());
                else
                    tpsLangaugeAlreadyFound.Add(tsLanguageID);


                tsTopicDesc = DataMethods.gsGetDBValue(oClientInfo, "TopicDesc", "tdHelpTopicDesc", "TopicID=" + lTopicID.ToString() + " AND LanguageID=" + tsLanguageID.gs2Sql());
            }

            return tsTopicDesc;
        }
        /// <summary>
        /// Erzeugt einen XMLStream für den Topictree CVS-WEBA-xx
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetTopicTreeXML(ClientInfo oClientInfo, string sLanguageID, string sEdition)
        {
            // Builds the topic tree as XML: active topics in TopicIndex order with their
            // description and DirectCallName in sLanguageID, filtered by edition rules and
            // carrying their window names. Returns an empty string when there is no active topic.
            FastString ofsXML = new FastString();

            string sFilter;
            string sSQL;
            string sTopicWindow;
            string sSortExpression;
            Recordset oRs;

            string tsTopicDesc;
            FastRecordset oFrsWindowNames;
            string tsEdition;
            string tsNotEdition;

            sSQL = "tdHelpTopics HT ";

            sFilter = "HT.InActive=0 ";

            sSortExpression = "HT.TopicIndex";
            
            // The two subqueries return NULL when the topic has no description row in sLanguageID,
            // which leaves the description empty here and triggers the fallback below.
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "HT.TopicID, HT.ParentTopic, HT.Edition, HT.NotEdition, (SELECT HTD.TopicDesc FROM tdHelpTopicDesc HTD WHERE HTD.TopicID= HT.TopicID AND LanguageID=" + sLanguageID.gs2Sql() + " ) AS TopicDesc, (SELECT HTD.DirectCallName FROM tdHelpTopicDesc HTD WHERE HTD.TopicID= HT.TopicID AND LanguageID=" + sLanguageID.gs2Sql() + " ) AS DirectCallName ", sSQL, sFilter, "", sSortExpression);
            
            if (oRs.EOF)
                return "";

            List<TreeData> oLIstItems = new List<TreeData>();

            while (!oRs.EOF)
            {
                tsEdition = oRs["Edition"].sValue;
                tsNotEdition = oRs["NotEdition"].sValue;
                // A topic skipped by edition rules never enters the list, so mBuildTopicTree also
                // leaves out its descendants.
                if (!string.IsNullOrEmpty(tsEdition) && !mbCheckEdition(oClientInfo, tsEdition, sEdition))
                {
                    oRs.MoveNext();
                    continue;
                }
                if (!string.IsNullOrEmpty(sEdition) && mbCheckEdition(oClientInfo, tsNotEdition, sEdition))
                {
                    oRs.MoveNext();
                    continue;
                }

                tsTopicDesc = oRs["TopicDesc"].sValue;

                // A missing description falls back through the alternative languages and finally
                // to the topic name.
                if (string.IsNullOrEmpty(tsTopicDesc))
                    tsTopicDesc = msGetAlternativeLanguageTopicDesc(oClientInfo, sLanguageID, oRs["TopicID"].lValue);

                sTopicWindow = "";
                // All window names of the topic are joined with ";", e.g. "Kunden;KundenListe",
                // and end up in the node's Data element.
                oFrsWindowNames = DataMethods.gfrsGetFastRecordset(oClientInfo, "WindowName", "tdHelpTopicWindows", "TopicID=" + oRs["TopicID"].lValue.ToString());
                while (!oFrsWindowNames.EOF)
                {
                    if (string.IsNullOrEmpty(sTopicWindow))
                        sTopicWindow = oFrsWindowNames[0].sValue;
                    else
                        sTopicWindow = sTopicWindow + ";" + oFrsWindowNames[0].sValue;
                    
                    oFrsWindowNames.MoveNext();
                }
                oFrsWindowNames.Close();
                
                oLIstItems.Add(new TreeData()
                {
                    lTopicID = oRs["TopicID"].lValue,
                    lTopicParentID = oRs["ParentTopic"].lValue,
                    sTopicDesc = tsTopicDesc,
                    sWindowNames = sTopicWindow,
                    sDirectCallName = oRs["DirectCallName"].sValue
                });

                oRs.MoveNext();
            }

            //Tree rebuilden
            ofsXML.bAppend("<wfTreeView>");
            // The tree starts at parent 0, the root level.
            mBuildTopicTree(ref oLIstItems, 0, ref ofsXML);
            ofsXML.bAppend("</wfTreeView>");

            oRs.Close();

            return ofsXML.sString;
        }
        /// <summary>
        /// Ermittelt die WebService URL aus den Einstellungen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        public static string gsGetWebServiceURL(ClientInfo oClientInfo)
        {
            // The URL is cached in the client value "OnlineHelp_WebServiceURL"; on first use it is
            // read from the OnlineHelpServerURL setting. An empty setting is cached as empty, so
            // the settings table is read again on each call until a value exists.
            string tsURL = ClientValues.gsGetClientValue(oClientInfo, "OnlineHelp_WebServiceURL", "");
            if (string.IsNullOrEmpty(tsURL))
            {
                tsURL = DataMethods.gsGetDBValue(oClientInfo, "SettingValue", "tsSettings", "Setting='OnlineHelpServerURL'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                ClientValues.gbSetClientValue(oClientInfo, "OnlineHelp_WebServiceURL", tsURL);
            }
            return tsURL;
        }
        /// <summary>
        /// Aufruf des WebService, um aus der Onlinehilfedatenbank einen XMLTreeStream zu holen. CVS-WEBA-xx
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpTreeFromWebService(string sServerURL, string sLanguageID, string sEdition)
        {
            // ServicePointManager.SecurityProtocol is process-wide, so setting TLS 1.2 here
            // applies to every later outgoing connection in the process, not only to this call.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            // 900000 milliseconds is a 15-minute timeout per call.
            oHelp.Timeout = 900000;
            oHelp.Url = sServerURL;

            // Returns the tree XML produced by the service for the language and edition; key and
            // version come first in every service call.
            return oHelp.gsGetHelpTreeXML(msKey, gsVersion, sLanguageID, sEdition);
        }
        /// <summary>
        /// Aufruf des WebService, um aus der Onlinehilfedatenbank ein Suchergebnis. CVS-WEBA-xx
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="sSearchText"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpSearchResultsFromWebService(string sServerURL, string sSearchText, string sLanguageID, string sEdition)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            oHelp.Timeout = 900000;
            oHelp.Url = sServerURL;

            // Returns the quick search HTML produced by the service.
            return oHelp.gsGetSearchResults(msKey, gsVersion, sLanguageID, sSearchText, sEdition);
        }
        /// <summary>
        /// Aufruf des WebService, um aus der Onlinehilfedatenbank ein Suchergebnis. CVS-WEBA-xx
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="sSearchText"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpFullTextSerachResultsFromWebService(string sServerURL, string sSearchText, string sLanguageID, string sEdition)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            oHelp.Timeout = 900000;
            oHelp.Url = sServerURL;

            // Returns the full-text search HTML produced by the service.
            return oHelp.gsGetFullTextSearchResults(msKey, gsVersion, sLanguageID, sSearchText, sEdition);
        }
        /// <summary>
        /// Aufruf des WebService im Falls eines Direktaufrufes, um aus der Onlinehilfedatenbank die Hilfe abzufragen. CVS-WEBA-xx
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="sWindowName"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetPartnerHelpContentFromWebService(string sServerURL, string sWindowName, string sLanguageID, string sEdition)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            oHelp.Timeout = 900000;
            oHelp.Url = sServerURL;

            // Asks the service for partner help content by window name.
            return oHelp.gsGetPartnerHelpContentByWindowName(msKey, gsVersion, sLanguageID, sWindowName, sEdition);
        }
        /// <summary>
        /// Aufruf des WebService im Falls eines Direktaufrufes, um aus der Onlinehilfedatenbank die Hilfe abzufragen. CVS-WEBA-xx
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="sWindowName"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpContentFromWebService(string sServerURL, string sWindowName, string sLanguageID, string sEdition)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            oHelp.Timeout = 900000;
            oHelp.Url = sServerURL;

            // Asks the service for help content by window name.
            return oHelp.gsGetHelpContentByWindowName(msKey, gsVersion, sLanguageID, sWindowName, sEdition);
        }
        /// <summary>
        /// Aufruf des WebService im Falle des mausklick Aufrufes, um aus der Onlinehilfedatenbank den Text abzufragen. CVS-WEBA-xx
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpContentFromWebService(string sServerURL, int lTopicID, string sLanguageID, string sEdition)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            oHelp.Url = sServerURL;
            oHelp.Timeout = 900000;

            // Asks the service for help content by topic ID; here the URL is set before the
            // timeout, which has the same effect as the other order.
            return oHelp.gsGetHelpContentByTopicID(msKey, gsVersion, sLanguageID, lTopicID, sEdition);
        }
        /// <summary>
        /// Aufruf des WebService im Falle der Vorschau, um aus der Onlinehilfedatenbank die Überschrift abzufragen.
        /// </summary>
        /// <param name="sServerURL"></param>
        /// <param name="lTopicID"></param>
        /// <param name="sLanguageID"></param>
        /// <param name="sEdition"></param>
        /// <returns></returns>
        public static string gsGetHelpTopicDescFromWebService(string sServerURL, int lTopicID, string sLanguageID, string sEdition)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            WebServiceOnlineHelp.OnlineHelp oHelp = new WebServiceOnlineHelp.OnlineHelp();
            oHelp.Url = sServerURL;
            oHelp.Timeout = 900000;

            // Asks the service for the description of one topic.
            return oHelp.gsGetHelpTopicDesc(msKey, gsVersion, sLanguageID, lTopicID, sEdition);
        }
        #endregion

        /// <summary>
        /// Hilfsdaten für das Erzeugen der Direktaufrufnamen
        /// </summary>
        private class TopicDirectCallNameHelper
        {
            /// <summary>
            /// Parent TopicID used to walk up when building direct call names; a value of 0, or a
            /// parent missing from the dictionary, ends the walk.
            /// </summary>
            public int lParentTopic;
            /// <summary>
            /// The topic's description in the language being processed, converted into one path
            /// segment.
            /// </summary>
            public string sDesc;
        }

        /// <summary>
        /// Daten eines Knotens im Topic Tree
        /// </summary>
        private class TreeData
        {
            /// <summary>
            /// TopicID written to the node's ID element and used as the parent key for its
            /// children.
            /// </summary>
            public int lTopicID;
            /// <summary>
            /// Parent TopicID that mBuildTopicTree matches against; 0 marks a root topic.
            /// </summary>
            public int lTopicParentID;
            /// <summary>
            /// Description already resolved through the alternative-language fallback.
            /// </summary>
            public string sTopicDesc;
            /// <summary>
            /// Window names of the topic joined with ";".
            /// </summary>
            public string sWindowNames;
            /// <summary>
            /// DirectCallName as computed by gbRewriteHelpTopicDirectCallNames; empty when that has
            /// not run for the language.
            /// </summary>
            public string sDirectCallName;
        }

        /// <summary>
        /// Bereiche der Startseite
        /// </summary>
        private enum StartPageTableType : int
        {
            /// <summary>
            /// These integer values are stored in the Type column of tdHelpStartPageLinks, and
            /// msGetStartPageTableHTML filters on them for each section of the start page.
            /// </summary>
            FAQTopTen = 1,
            TopTenNewSoftware = 2,
            FirstStepsInDorrador = 3,
            Configuration = 4,
            DayliWork = 5,
            AdditionalHelp = 6,
        }
    }
}
