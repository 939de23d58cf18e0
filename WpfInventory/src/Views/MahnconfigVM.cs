/*
 * View model for the reminder settings dialog. SetOptionen keeps the given OptionenObj and copies
 * five of its flags into properties, and MahnConfig later writes four of those flags back into
 * that same object when saving. The flag properties are plain get/set pairs without change
 * notification, while the four text properties raise PropertyChanged on every set. The texts are
 * never filled from the options here, because the window loads and saves them itself.
 */
using InventoryBibliothek;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    internal class MahnConfigVM : ObservableObject
    {
        /// <summary>
        /// Public so that the MahnConfig window can write the edited values straight into this
        /// object; it is null until SetOptionen runs.
        /// </summary>
        public OptionenObj optionen;
        /// <summary>
        /// Backs mwPreisLManzeigen.
        /// </summary>
        private bool _mwMehrDetails;
        private bool _mwZustandLManzeigen;
        private bool _mwIdLManzeigen;
        private bool _mwISBNanzeigen;
        private bool _mwEMailanmich;
        /// <summary>
        /// The four text fields stay null unless their properties are set, since SetOptionen does
        /// not touch them.
        /// </summary>
        private string _mwEMailtext1;
        private string _mwEMailtext2;
        private string _mwEMailtext3;
        private string _mwEMailtext4;

        /// <summary>
        /// Initializes a new instance of the <see cref="MahnConfigVM"/> class.
        /// </summary>
        public MahnConfigVM()
        {
        }

        /// <summary>
        /// Anmeldungen an Events der THemengruppen-Commands führen hier aus
        /// </summary>
        public override void AnmeldenAnCommands()
        {
        }

        /// <summary>
        /// Setzt das OPTIONEN-OBj.
        /// </summary>
        /// <param name="u_optionen">optionen</param>
        public void SetOptionen(OptionenObj u_optionen)
        {
            // u_optionen must not be null, because the next lines read from it.
            this.optionen = u_optionen;
            this.mwIdLManzeigen = this.optionen.mwIdLManzeigen;
            this.mwISBNanzeigen = this.optionen.mwISBNanzeigen;
            this.mwZustandLManzeigen = this.optionen.mwZustandLManzeigen;
            this.mwPreisLManzeigen = this.optionen.mwPreisLManzeigen;
            // Gives true only when mwSendEMailBack compares equal to true, and false in every
            // other case.
            this.mwEMailanmich = this.optionen.mwSendEMailBack == true ? true : false;
        }

        /// <summary>
        /// Setzt die Anzeige von Preisen
        /// </summary>
        public bool mwPreisLManzeigen
        {
            get
            {
                return this._mwMehrDetails;
            }

            // Raises no PropertyChanged, so a binding that has already read the value is not told
            // of later changes; the other flag properties behave the same way.
            set
            {
                this._mwMehrDetails = value;
            }
        }

        /// <summary>
        /// Setzt die Anzeige von Zustand
        /// </summary>
        public bool mwZustandLManzeigen
        {
            get
            {
                return this._mwZustandLManzeigen;
            }

            set
            {
                this._mwZustandLManzeigen = value;
            }
        }

        /// <summary>
        /// Setzt die Anzeige der Id
        /// </summary>
        public bool mwIdLManzeigen
        {
            get
            {
                return this._mwIdLManzeigen;
            }

            set
            {
                this._mwIdLManzeigen = value;
            }
        }

        /// <summary>
        /// Setzt die Anzeige von ISBN
        /// </summary>
        public bool mwISBNanzeigen
        {
            get
            {
                return this._mwISBNanzeigen;
            }

            set
            {
                this._mwISBNanzeigen = value;
            }
        }

        /// <summary>
        /// Setzt SendenEmailZuzurück
        /// </summary>
        public bool mwEMailanmich
        {
            get
            {
                return this._mwEMailanmich;
            }

            set
            {
                this._mwEMailanmich = value;
            }
        }

        /// <summary>
        /// Setzt die MailOBen
        /// </summary>
        public string mwEMailtext1
        {
            get
            {
                return this._mwEMailtext1;
            }

            // Raises PropertyChanged after storing the value, so bound controls read the new text.
            set
            {
                this._mwEMailtext1 = value;
                base.RaisePropertyChanged(nameof(mwEMailtext1));
            }
        }

        /// <summary>
        /// Setzt die MailUnten
        /// </summary>
        public string mwEMailtext2
        {
            get
            {
                return this._mwEMailtext2;
            }

            set
            {
                this._mwEMailtext2 = value;
                base.RaisePropertyChanged(nameof(mwEMailtext2));
            }
        }

        /// <summary>
        /// Setzt die Anrede weiblich
        /// </summary>
        public string mwEMailtext3
        {
            get
            {
                return this._mwEMailtext3;
            }

            set
            {
                this._mwEMailtext3 = value;
                base.RaisePropertyChanged(nameof(mwEMailtext3));
            }
        }

        /// <summary>
        /// Setzt die Anrede männlich
        /// </summary>
        public string mwEMailtext4
        {
            get
            {
                return this._mwEMailtext4;
            }

            // Follows the same store-then-notify pattern; MahnConfig uses this slot for the male
            // salutation.
            set
            {
                this._mwEMailtext4 = value;
                base.RaisePropertyChanged(nameof(mwEMailtext4));
            }
        }
    }
}
