using Swashbuckle.AspNetCore.Annotations;

namespace Models.Super
{
    /// <summary>
    /// Plain identity of a person by id, first name and last name.
    /// </summary>
    public class Person
    {
        /// <summary>
        /// The empty constructor lets deserializers and derived types build the object.
        /// </summary>
        public Person()
        {
        }
        public Person(int id, string firstName, string lastName)
        {
            this.id = id;
            this.firstName = firstName;
            this.lastName = lastName;
        }

        /// <summary>
        /// Identifier der Person
        /// </summary>
        [SwaggerSchema("Identifier der Person")]
        public int id { get; set; }
        /// <summary>
        /// Name der Person
        /// </summary>
        [SwaggerSchema("Vorname")]
        public string firstName { get; set; }
        /// <summary>
        /// Name der Person
        /// </summary>
        [SwaggerSchema("Nachname")]
        public string lastName { get; set; }
    }
}
