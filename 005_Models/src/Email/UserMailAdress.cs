/*
 * Adds an e-mail address to the id and names inherited from Person.
 */
using Models.Super;

namespace Models.Email
{
    public class UserMailAdress : Person
    {
        public string Email { get; set; }
    }
}
