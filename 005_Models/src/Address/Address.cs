using Models.User;
using Swashbuckle.AspNetCore.Annotations;
using System;

namespace Models.Address
{
    /// <summary>
    /// Eine Adresse
    /// </summary>
    public class Address : AddressBase
    {
        /// <summary>
        /// Erstellt eine Instanz vom Object "Address"
        /// </summary>
        /// <param name="managerId">Id der Adresse in AFS-Manager</param>
        /// <param name="number">Nummer der Adresse in AFS-Manager</param>
        /// <param name="description">Bezeichnung der Adresse</param>
        /// <param name="plz">Postleitzahl in AFS-Manager</param>
        /// <param name="town">Ort in AFS-Manager</param>
        /// <param name="firstName">Vorname in AFS-Manager</param>
        /// <param name="lastName">Nachname in AFS-Manager</param>
        /// <param name="companyOne">Bezeichung der Firma in AFS-Manager</param>
        public Address(int managerId, string number, string description, string plz, string town, string firstName, string lastName, string companyOne) : base(managerId, number, description, plz, town, firstName, lastName, companyOne)
        {
            
        }

        /// <summary>
        /// The constructor passes no email to the base, so Email is always the empty-string default
        /// until set afterwards.
        /// </summary>
        [SwaggerSchema(Description = "Anrede")]
        public string Salutation { get; set; }

        [SwaggerSchema(Description = "Zweite Bezeichnung der Adresse")]
        public string CompanyTwo { get; set; }

        [SwaggerSchema(Description = "Straße")]
        public string Street { get; set; }

        /// <summary>
        /// Titel is the property name even though the schema text says Title; clients bind to the
        /// property name.
        /// </summary>
        [SwaggerSchema(Description = "Title")]
        public string Titel { get; set; }

        [SwaggerSchema(Description = "Land")]
        public string Country { get; set; }

        /// <summary>
        /// telefone and telefoneTwo keep lower-case names; renaming them changes the property names
        /// clients see.
        /// </summary>
        [SwaggerSchema(Description = "Telfonnummer")]
        public string telefone { get; set; }

        [SwaggerSchema(Description = "Zweite Telefonnummer")]
        public string telefoneTwo { get; set; }

        [SwaggerSchema(Description = "Handynummer")]
        public string Mobile { get; set; }

        [SwaggerSchema(Description = "Telefax Nummer")]
        public string Telefax { get; set; }

        [SwaggerSchema(Description = "Web Adresse")]
        public string Website { get; set; }

        /// <summary>
        /// Per the schema text, this flag reflects a setup-wide setting and is the same for every
        /// contact person, not a per-address choice.
        /// </summary>
        [SwaggerSchema(Description = "Gibt an Ob Onlineanmeldung eines Ansprechpartner erlaubt ist (Bei jedem Ansprechpartner gleich je nachdem was in Setup eingestellt wurde!)")]
        public bool EmployeeCanSetOnlinePermission { get; set; }
    }
}
