/*
 * Event data wrapping a single Person, whose reference is stored by the constructor.
 */
using Entities;
using System;

namespace WpfInventory.Helpers
{
    public class PersonEventArgs : EventArgs
    {
        public PersonEventArgs(Person person)
        {
            this.person = person;
        }

        public Person person { get; set; }
    }
}
