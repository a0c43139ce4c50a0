using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using Rebex.Net;
using System;

namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
    
    /// <summary>
    /// Folderproperty (string)
    /// Inhalte einer solchen StringFolderProperty
    /// </summary>
    public class EwsFolderInfoProperties
    {
        /// <summary>
        /// Der Name des Ordners
        /// </summary>
        public string Name { get; }
        
        /// <summary>
        /// Liefert ob der Ordner auswählbar ist
        /// </summary>
        public bool IsSelectable { get; }
        
        /// <summary>
        /// Liefert ob der Ordner gelesen werden darf
        /// </summary>
        public bool ReadOnly{ get; }

        /// <summary>
        /// Liefert/setzt ob der Ordner abonniert ist
        /// </summary>
        public bool Subscribed { get; set; }

        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="oEwsFolderInfo"></param>
        public EwsFolderInfoProperties(EwsFolderInfo oEwsFolderInfo)
        {
            // Only the name is taken from the EWS folder info. IsSelectable and ReadOnly keep
            // their default false, and Subscribed stays false until it is set.
            Name = oEwsFolderInfo.Name;
        }

        /// <summary>
        /// Überrschreibt die Vergleichsmethode
        /// </summary>
        /// <param name="obj">Das Vergleichsobjekt</param>
        /// <returns>ob gleich oder nicht</returns>
        public override bool Equals(object obj)
        {
            // Objects of a derived type are never equal to this type, because the exact runtime
            // types are compared.
            if (ReferenceEquals(null, obj) || obj.GetType() != this.GetType()) return false;
            // Names are compared without regard to case, using the current culture. For example,
            // "Inbox" equals "INBOX".
            return String.Equals(Name, ((EwsFolderInfoProperties)obj).Name, StringComparison.CurrentCultureIgnoreCase);
        }

        /// <summary>
        /// Hashcode des Strings zurückgeben
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            return StringComparer.CurrentCultureIgnoreCase.GetHashCode(Name);
        }

        /// <summary>
        /// Liefert den Namen zurück
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // The name is returned, so the object can be shown directly in lists.
            return Name;
        }
    }
}
