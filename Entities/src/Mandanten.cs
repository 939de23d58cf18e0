/*
 * Declares an empty class with only a public empty constructor and no members.
 */
namespace Entities
{
    public class Mandanten
    {
        public Mandanten()
        {
            
        }
    }
}
