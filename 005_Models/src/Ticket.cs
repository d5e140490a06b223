using System;
using System.Collections.Generic;
using Models.Address;
using Models.Super;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Klasse für ein Ticket, enthät zusätzliche Informationen wie die zugewisene Adresse
    /// </summary>
    public class Ticket : TicketBase
    {
        /// <summary>
        /// The base class is given DateTime.MinValue as the last update time, so LastUpdate carries
        /// no real value for this type.
        /// </summary>
        public Ticket(int id, int state, bool isClosed, string number, DateTime date, string description, string searchText, int art, string priority, AddressBase address, bool onlineRelease) 
            :  base(id, state, isClosed, number, date, description, searchText, DateTime.MinValue, priority)
        {
            // Setting these again repeats what the base constructor already did; the values are
            // the same.
            Id = id;
            Number = number;
            Date = date;
            Description = description;
            AddressSearchText = searchText;
            Art = art;
            this.address = address;
            OnlineRelease = onlineRelease;
            
        }
        /// <summary>
        /// Die Anhänge der Arbeitsschritte
        /// </summary>
        [SwaggerSchema("Priorität des Tickets")]
        public List<Attachment> Attachments { get; set; }
        /// <summary>
        /// Daten der zugewiesenen Adresse
        /// </summary>
        [SwaggerSchema("Basis Daten der zugehörigen Adresse")]
        public AddressBase address { get; set; }
        /// <summary>
        /// Gibt an ob die Online Freigabe aktiviert ist oder nicht
        /// </summary>
        [SwaggerSchema("Gibt an Ob das Ticket für Kunden freigegeben wurde")]
        public bool OnlineRelease { get; set; }
    }
}
