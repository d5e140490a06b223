using Swashbuckle.AspNetCore.Annotations;
using System;
using System.Collections.Generic;

namespace Models
{
    /// <summary>
    /// Klass für den Mitabreiter, enthält nur allgemine Infomationen
    /// Namen und Co. sind in Super.Person vorhanden
    /// </summary>
    public class Employee : Super.Person
    {
        /// <summary>
        /// Parameterless constructor so a serializer can create the object; none of the contact
        /// fields are set by it.
        /// </summary>
        public Employee()
        {
        }

        public Employee(int id, string firstName, string lastName) : base(id, firstName, lastName)
        {
        }

        /// <summary>
        /// The contact fields are stored as they are passed in; Password, permissions and groups
        /// stay null.
        /// </summary>
        public Employee(int id, string firstName, string lastName, string EMail, string telefone, string fax, string handy) : base(id, firstName, lastName)
        {
            this.EMail = EMail;
            this.Telefone = telefone;
            this.Fax = fax;
            this.Handy = handy;
        }

        /// <summary>
        /// Email Addresse des Mitarbeiter
        /// </summary>
        [SwaggerSchema("Email-Adresse des Mitarbeiters")]
        public string EMail { get; set; }
        /// <summary>
        /// Die Telefonnummer des Mitarbeiter
        /// </summary>
        [SwaggerSchema("Fax-Adresse des Mitarbeiters")]
        public string Telefone { get; set; }
        /// <summary>
        /// Faxnummer des Mitarbeiter
        /// </summary>
        [SwaggerSchema("Telefonnummer des Mitarbeiters")]
        public string Fax { get; set; }
        /// <summary>
        /// Handynummer des Mitarbeiter
        /// </summary>
        [SwaggerSchema("Hanynummer des Mitarbeiters")]
        public string Handy { get; set; }
        /// <summary>
        /// Gesetzter Benutzerpasswort des Mitarbeiters
        /// </summary>
        public string Password { get; set; }
        /// <summary>
        /// Liste der zugewiesenen Berechtigungen
        /// </summary>
        public List<string> permissions { get; set; }
        /// <summary>
        /// Liste der zugewiesenen Gruppen Ids
        /// </summary>
        public int[] groups { get; set; }
    }

    /// <summary>
    /// Group of employees, identified by Id, with a display text.
    /// </summary>
    public class EmployeeGroupe
    {
        public EmployeeGroupe(int id, string description)
        {
            Id = id;
            Description = description;
        }

        public int Id { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// Assigns a ticket to an employee or a group; Type says which one, and value holds the
    /// matching id.
    /// </summary>
    public struct EmployeeGroupTicket
    {
        /// <summary>
        /// Clients are expected to send the text employee or groupe exactly as written in this
        /// schema.
        /// </summary>
        [SwaggerSchema("Type -> employee oder groupe")]
        public string Type { get; set; }
        [SwaggerSchema("Id des Mitarbeiters oder der Gruppe")]
        public int value { get; set; }

        [SwaggerSchema("Ob der Mitarbeiter/Gruppe nur Beobachter ist")]
        public bool IsObserver { get; set; }
    }
}
