/*
 * Base record for inventory-style items, holding a string Id, an integer Index and a display text
 * Bezeichnung. All three start as empty or zero, and Bezeichnung never reads back as null.
 */
using System;

namespace ASVApiClient
{
    public class InvBase
    {
        private string _id;
        private int index;
       
        private string _Bezeichnung;

        public InvBase()
        {
            this.Bezeichnung = string.Empty;
            this.Id = string.Empty;
            this.index = 0;
        }

        public virtual string Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public int Index
        {
            get { return index; }
            set { index = value; }
        }
        /// <summary>
        /// Bezeichnung is virtual, so subclasses can override it.
        /// </summary>
        public virtual string Bezeichnung
        {
            get
            {
                // A stored null reads back as an empty string.
                if (_Bezeichnung != null)
                    return _Bezeichnung;
                else
                    return string.Empty;
            }
            set { _Bezeichnung = value; }
        }
    }
}
