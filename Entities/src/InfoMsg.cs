/*
 * Event arguments for a message shown to the user: fixed text, an icon kind, an optional image and
 * a timestamp of which only the time of day is exposed. Text and timestamp can only be set through
 * a constructor, while FehlerArt and ErrorIcon stay writable.
 */
using InventoryBibliothek;
using System;
using System.Windows.Media.Imaging;


namespace Entities
{
    public class InfoMsg : EventArgs
    {
        enumErrorIcons _FehlerArt;
        public enumErrorIcons FehlerArt
        {
            get
            {
                return _FehlerArt;
            }
            set
            {
                _FehlerArt =
                    value;
            }
        }
        private readonly string _text;
        public string Text { get { return _text; } }

        /// <summary>
        /// ToLongTimeString keeps only the time of day, formatted by the current culture; the date
        /// part is dropped.
        /// </summary>
        public string Date { get { return _date.ToLongTimeString(); } }


        BitmapImage _errorIcon;

        public BitmapImage ErrorIcon
        {
            get { return _errorIcon; }
            set { _errorIcon = value; }
        }

        /// <summary>
        /// The initializer runs first, but each constructor then assigns its own value.
        /// </summary>
        readonly DateTime _date = DateTime.Now;

        /// <summary>
        /// Uses the caller's date, so a message can carry a time other than now.
        /// </summary>
        public InfoMsg(string text, DateTime date, enumErrorIcons u_fehlerArt)
        {
           FehlerArt = u_fehlerArt;
            _text = text;
            _date = date;
        }

        /// <summary>
        /// A message without a kind is shown as Info.
        /// </summary>
        public InfoMsg(string text) : this(text, enumErrorIcons.Info)
        {
        }

        /// <summary>
        /// Timestamps the message with the current time.
        /// </summary>
        public InfoMsg(string text, enumErrorIcons u_fehlerArt)
        {
            FehlerArt = u_fehlerArt;
            _text = text;
            _date = DateTime.Now;

        }
    }
}
