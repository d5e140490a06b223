using Swashbuckle.AspNetCore.Annotations;

namespace Models.Address
{
    /// <summary>
    /// Minimal Daten einer Adresse
    /// </summary>
    public class AddressBase
    {
        /// <summary>
        /// Erstellt eine Instanz vomm Objekt "AddressBase"
        /// </summary>
        /// <param name="id">Id der Addresse</param>
        /// <param name="number">Nummer der Adresse in AFS-Manager</param>
        /// <param name="description">Bezeichnung der Adresse</param>
        /// <param name="managerId">Id der Adresse in AFS-Manager</param>
        /// <param name="email">E-Mail-Adresse</param>
        public AddressBase(int id, string number, string description, int managerId, string email)
        {
            // This constructor sets only identifiers, description and email; Plz, Town, firstName,
            // lastName and CompanyOne stay null.
            this.Id = id;
            this.Number = number;
            this.Description = description;
            this.ManagerId = managerId;
            this.Email = email;
        }

        /// <summary>
        /// Erstellt eine Instanz vomm Objekt "AddressBase"
        /// </summary>
        /// <param name="managerId">Id der Adresse in AFS-Manager</param>
        /// <param name="number">Nummer der Adresse in AFS-Manager</param>
        /// <param name="description">Bezeichnung der Adresse</param>
        /// <param name="plz">Postleitzahl in AFS-Manager</param>
        /// <param name="town">Ort in AFS-Manager</param>
        /// <param name="firstName">Vorname in AFS-Manager</param>
        /// <param name="lastName">Nachname in AFS-Manager</param>
        /// <param name="CompanyOne">Bezeichung der Firma in AFS-Manager</param>
        /// <param name="email">E-Mail-Adresse</param>
        public AddressBase(int managerId, string number, string description, string plz, string town, string firstName, string lastName, string CompanyOne, string email = "")
        {
            // This constructor never sets Id, so it stays 0; use the other constructor when the
            // local id is known.
            this.ManagerId = managerId;
            this.Number = number;
            this.Description = description;
            // Plz, Town, names and company are only filled here; the five-argument constructor
            // leaves them null.
            this.Plz = plz;
            this.Town = town;
            this.firstName = firstName;
            this.lastName = lastName;
            this.CompanyOne = CompanyOne;
            // Email defaults to an empty string when omitted, not null, so callers checking for a
            // missing address must test for empty.
            this.Email = email;
        }

        /// <summary>
        /// Read-only in the schema because the id is assigned on the service side, not taken from
        /// clients.
        /// </summary>
        [SwaggerSchema(ReadOnly = true, Description = "Identifier der Adresse")]
        public int Id { get; set; }

        [SwaggerSchema(Description = "Nummer der Adresse")]
        public string Number { get; set; }

        [SwaggerSchema(Description = "Bezeichnung der Adresse")]
        public string Description { get; set; }

        [SwaggerSchema(Description = "Id der Adresse in AFS-Manager")]
        public int ManagerId { get; set; }

        [SwaggerSchema(Description = "Postleizahl der Adresse")]
        public string Plz { get; set; }

        [SwaggerSchema(Description = "Ort der Adresse")]
        public string Town { get; set; }

        /// <summary>
        /// firstName and lastName keep lower-case names, so their serialized names may differ in
        /// casing from the other properties depending on serializer settings.
        /// </summary>
        [SwaggerSchema(Description = "Vorname")]
        public string firstName { get; set; }

        [SwaggerSchema(Description = "Nachname")]
        public string lastName { get; set; }

        [SwaggerSchema(Description = "Erste Firmenbezeichnung")]
        public string CompanyOne { get; set; }

        [SwaggerSchema(Description = "E-Mail Adresse")]
        public string Email { get; set; }
    }
}
