/*
 * Holds an employee's id, first and last name, email and modification stamp in public fields.
 */
namespace Nortavex.WS.Entities
{
    public class Employee
    {
        public long id;
        public string firstName;
        public string lastName;
        public string email;
        public long modified;
    }
}
