using Swashbuckle.AspNetCore.Annotations;
using System;

namespace Models
{
    /// <summary>
    /// Anhänge eines Arbeitsschrittes bzw. eines Tickets
    /// </summary>
    public class Attachment
    {
        /// <summary>
        /// ToCalculate and ManagerId are not set by this constructor, so they stay false and 0
        /// unless they are assigned afterwards.
        /// </summary>
        public Attachment(int id, string description, string type, double quantity, DateTime date, int workstepId)
        {
            Id = id;
            Description = description;
            Type = type;
            Quantity = quantity;
            Date = date;
            WorkstepId = workstepId;
        }

        /// <summary>
        /// Identifier des Anhangs
        /// </summary>
        [SwaggerSchema("Identifier des Anhangs", ReadOnly = true)]
        public int Id { get;}
        /// <summary>
        /// Bezeichnung des Anhangs
        /// </summary>
        [SwaggerSchema("Bezeichnugndes Anhangs")]
        public string Description { get; }
        /// <summary>
        /// Type des Anhangs (<see cref="ModelProperties.AttachmentTypeWork"/> für Artikel, <see cref="ModelProperties.AttachmentTypeFile"/> für Datei)
        /// </summary>
        [SwaggerSchema("Type des Anhang -> Artikel,Datei")]
        public string Type { get; }
        /// <summary>
        /// Anzahl der des Items, Nur bei Artikeln vorhanden
        /// </summary>
        [SwaggerSchema("Anzahl des Artikel -> Nur bei Artikel")]
        public double Quantity { get;}
        /// <summary>
        /// Ob das Item in Manager Berechnet werden soll?
        /// Nur bei Artikeln vorhanden
        /// </summary>
        [SwaggerSchema("Ob berechnet werden soll -> Nur bei Artikel")]
        public bool ToCalculate { get; set; }
        /// <summary>
        /// Id des Artikels in Manager Datenbank
        /// </summary>
        [SwaggerSchema("Id des Artikels in Manager Datenbank -> Nur bei Artikel")]
        public int ManagerId { get; set; }
        /// <summary>
        /// Arbeitsschritt wo der Artikel zugeordnet ist
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int WorkstepId { get; set; }
        /// <summary>
        /// Datum an dem der Artikel hinzugefügt wurde
        /// </summary>
        [SwaggerSchema("Datum wann Anhang hinzugefügt wurdde")]
        public DateTime Date { get; set; }
    }
}
