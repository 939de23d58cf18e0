/*
 * Holds one person for a reminder list: name, first name, email, a status text, an id and a
 * selection flag. All members are plain fields behind getters and setters without change
 * notification.
 */
namespace Entities
{
    public class MahnPerson
    {
        string _Name;
        string _Vorname;
        string eMail;
        string _Status;
        string _id;
        bool isSelected;
        public string Name { get { return _Name; } set { _Name = value; } }

        public string Vorname { get { return _Vorname; } set { _Vorname = value; } }

        public string EMail { get { return eMail; } set { eMail = value; } }

        public string Status { get { return _Status; } set { _Status = value; } }

        public string Id { get { return _id; } set { _id = value; } }
        /// <summary>
        /// Changing this value raises no notification, so a bound view does not update by itself.
        /// </summary>
        public bool IsSelected { get { return isSelected; } set { isSelected = value; } }
    }
}
