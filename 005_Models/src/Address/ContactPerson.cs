using Models.Super;
using Swashbuckle.AspNetCore.Annotations;
using System;

namespace Models.Address
{
    /// <summary>
    /// Klasse für Ansprechpartner
    /// </summary>
    public class ContactPerson : Person
    {
        /// <summary>
        /// Parameterless constructor, likely for deserialization or object initializers; all fields
        /// keep their defaults, so OnlinePermission is false.
        /// </summary>
        public ContactPerson():base()
        {
            
        }

        /// <summary>
        /// Erstellt eine Instanz vom Object "ContactPerson"
        /// </summary>
        /// <param name="id">Id der Adresse</param>
        /// <param name="managerId">Id in AFS-Manager</param>
        /// <param name="salutation">Anrede</param>
        /// <param name="firstName">Vorname</param>
        /// <param name="lastName">Nachname</param>
        /// <param name="department">Abteilung</param>
        /// <param name="email">E-Mail-Adresse</param>
        public ContactPerson(int id, int managerId, string salutation, string firstName, string lastName, string department, string email) : base(id, firstName, lastName)
        {
            // Telefone and Mobile are left null by this constructor; use the nine-argument
            // overload when phone numbers are available.
            this.ManagerId = managerId;
            this.Salutation = salutation;
            this.Department = department;
            this.Email = email;
        }

        /// <summary>
        /// Erstellt eine Instanz vom Object "ContactPerson"
        /// </summary>
        /// <param name="id">Id der Adresse</param>
        /// <param name="managerId">Id in AFS-Manager</param>
        /// <param name="salutation">Anrede</param>
        /// <param name="firstName">Vorname</param>
        /// <param name="lastName">Nachname</param>
        /// <param name="department">Abteilung</param>
        /// <param name="telefone">Telefon-Nummer</param>
        /// <param name="mobile">Handy-Nummer</param>
        /// <param name="email">E-Mail-Adresse</param>
        public ContactPerson(int id, int managerId, string salutation, string firstName, string lastName, string department, string telefone, string mobile, string email) : base(id, firstName, lastName)
        {
            // Neither constructor sets OnlinePermission, so it starts false and must be assigned
            // explicitly to grant ticket system access.
            this.ManagerId = managerId;
            this.Salutation = salutation;
            this.Department = department;
            this.Telefone = telefone;
            this.Mobile = mobile;
            this.Email = email;
        }

        /// <summary>
        /// ManagerId is separate from the Id passed to the base, so both identifiers must be kept
        /// distinct when mapping.
        /// </summary>
        [SwaggerSchema(Description = "Id des Ansprechpartners in Manager")]
        public int ManagerId { get; set; }

        [SwaggerSchema(Description = "Anrede")]
        public string Salutation { get; set; }

        [SwaggerSchema(Description = "Abteilung")]
        public string Department { get; set; }

        [SwaggerSchema(Description = "Telefonnummer")]
        public string Telefone { get; set; }

        [SwaggerSchema(Description = "Handynummer")]
        public string Mobile { get; set; }

        [SwaggerSchema(Description = "E-Mail-Adresse")]
        public string Email { get; set; }

        /// <summary>
        /// Whether this may be set depends on EmployeeCanSetOnlinePermission on the owning Address.
        /// </summary>
        [SwaggerSchema(Description = "Gibt an Ob Benutzer zugang in Ticketsystem hat")]
        public bool OnlinePermission { get; set; }
    }
}
