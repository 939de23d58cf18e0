/*
 * Holds an id/name pair of strings; both start as empty strings, not null.
 */
namespace Entities
{
    public class ListeMapKeyValue
    {
        public ListeMapKeyValue()
        {
            Id = string.Empty;
            Bezeichnung = string.Empty;
        }
        public string Id { get; set; }
        public string Bezeichnung { get; set; }
    }
}
