/*
 * Holds the base data of a work step: identifier, sort number, contact description, creating
 * employee and a name, all set through the constructor, plus an optional appointment. Id, Number,
 * ContactDescription and Employee are get-only, so changing them requires constructing a new
 * object. Description and Appointment stay settable afterwards.
 */
using Models.User;
using System;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    public class WorkStepBase
    {
        /// <summary>
        /// Appointment is not a parameter, so it starts as null until assigned. No argument is
        /// checked: null strings or a null employee are stored as given.
        /// </summary>
        public WorkStepBase(int id, int number, string contactDescription, Employee employee, string description)
        {
            Id = id;
            Number = number;
            ContactDescription = contactDescription;
            Employee = employee;
            Description = description;
        }

        /// <summary>
        /// Identifizierer des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Identifier des Worksteps", ReadOnly = true)]
        public int Id { get; }
        /// <summary>
        /// Sortiernummer
        /// </summary>
        [SwaggerSchema("Sortiernummer des Worksteps")]
        public int Number { get; }
        /// <summary>
        /// Beschreibung des gewählten Kontaktes
        /// </summary>
        [SwaggerSchema("Beschreibung des zugewiesenen Kontakts")]
        public string ContactDescription { get; }
        /// <summary>
        /// Mitarbeiter
        /// </summary>
        [SwaggerSchema("Person die den Arbeitsschritt erstellt hat")]
        public Employee Employee { get; }
        /// <summary>
        /// Bezeichnung des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Bezeichnung des Arbeitsschrittes")]
        public string Description { get; set; }
        /// <summary>
        /// Termin zum Arbeitsschritt
        /// </summary>
        [SwaggerSchema("Termin des Arbeitsschrittes")]
        public DateTime? Appointment { get; set; }
    }
}
