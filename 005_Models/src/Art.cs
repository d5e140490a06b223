/*
 * Models one ticket or contact kind as a mutable data object; callers either use the empty
 * constructor and setters, or one of two constructors that fill a subset of the properties.
 */
using Swashbuckle.AspNetCore.Annotations;
using System;

namespace Models
{
    /// <summary>
    /// Klasse für Ticket- oder Kontaktarten
    /// </summary>
    public class Art
    {
        public Art()
        {
        }

        /// <summary>
        /// Sets only Id and Description; Type, Interval, ParentId, ToCalculate and IconIndex stay
        /// at the int default 0.
        /// </summary>
        public Art(int id, string description)
        {
            Id = id;
            Description = description;
        }
        /// <summary>
        /// Trailing parameters default to 0, so Art(5, 1, "Service") yields Interval, ParentId,
        /// ToCalculate and IconIndex all 0.
        /// </summary>
        public Art(int id,int type, string description, int interval = 0, int parentId = 0, int toCalculate = 0, int iconIndex = 0)
        {
            Id = id;
            Type = type;
            Description = description;
            Interval = interval;
            ParentId = parentId;
            ToCalculate = toCalculate;
            IconIndex = iconIndex;
        }

        /// <summary>
        /// Eindeutige Identifier
        /// </summary>
        [SwaggerSchema("Identifier der Art", ReadOnly = true)]
        public int Id { get; set; }
        /// <summary>
        /// Type der Art
        /// </summary>
        [SwaggerSchema("Type der Art; 0 = Ticketart; 1 = Kontaktart")]
        public int Type { get; set; }
        /// <summary>
        /// Bezeichnung der Art
        /// </summary>
        [SwaggerSchema("Bezeichnugn der Art")]
        public string Description { get; set; }

        
        public int Interval { get; set; }

       
        public int ParentId { get; set; }

        public int ToCalculate { get; set; }

        public int IconIndex { get; set; }
    }
}
