/*
 * The view model for the cover-replacement popup. PutData takes the item and its cover. Two flags
 * record whether the picture or the text is wrong. The own-picture command fills UseOwnPic with a
 * chosen file path, and an empty string means none.
 */
using System.Windows.Input;
using System.Windows.Media.Imaging;
using Entities;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Helpers;

namespace WpfInventory.Views.PopUp
{
    public class DeleteBookIconVM : ObservableObject
    {
        #region informationen vom Hauptfenster
        public Lernmittel lernmittel { get; set; }
        bool bildfalsch;
		/// <summary>
		/// Each flag setter raises PropertyChanged even when the value does not change.
		/// </summary>
		public bool Bildfalsch
        {
            get { return bildfalsch; }
            set
            {
                bildfalsch = value;
				this.RaisePropertyChanged("Bildfalsch");
            }
        }
		bool textfalsch;
		public bool Textfalsch
		{
			get { return textfalsch; }
			set
			{
				textfalsch = value;
				this.RaisePropertyChanged("Textfalsch");
			}
		}
		#endregion

		#region variablen
		private string useOwnPic;

		public string UseOwnPic 
		{
			get
			{
				return useOwnPic;
			}
			set
			{
				useOwnPic = value;
				this.RaisePropertyChanged("UseOwnPic");
			}
		}
		#endregion
		#region Methoden
		/// <summary>
		/// Starts with an empty string rather than null, the same value a cancelled file choice
		/// produces.
		/// </summary>
		public override void AnmeldenAnCommands()
		{
			UseOwnPic = "";
		}
		/// <summary>
		/// Die mitsgeschickten Werte lesen.
		/// </summary>
		/// <param name="lm"> Lernmittel zu dem das Coverbild gelesen werden soll</param>
		public void PutData(Lernmittel lm)
		{
			// lm must be non-null. CoverLernmittel raises no change notification, so a view
			// already bound sees the new cover only if it reads the property again.
			lernmittel = lm;
			// Cover aktualisieren
			this.CoverLernmittel = lm.CoverLernmittel;
		}
		#endregion
		#region Commands
		#region Eigenes Bild für Ersatz nehmen
		public ICommand cmdUseOwnPicture => new RelayCommand(UseOwnPicCmd, canUseOwnPicCmd);

		private bool canUseOwnPicCmd(object obj)
		{
			return true;
		}
		/// <summary>
		/// The .png filter is listed first and is therefore preselected. Cancelling sets UseOwnPic
		/// back to "", which discards any earlier choice.
		/// </summary>
		private void UseOwnPicCmd(object obj)
		{
            System.Windows.Forms.OpenFileDialog ofd = new System.Windows.Forms.OpenFileDialog();
            ofd.Title = "Buchcover-Datei auswählen";
            ofd.Filter = "Bilddateien (*.png)|*.png|" +
                        "Bilddateien (*.jpg)|*.jpg|" +
                        "Alle Dateien (*.*)|*.*";

            if (ofd.ShowDialog() == System.Windows.Forms.DialogResult.OK)	// ausgewählt
            {
                UseOwnPic = ofd.FileName;
            }
            else
            {
				UseOwnPic = "";
			}
		}
		#endregion
		#endregion
		#region member:
		#region auf View gebundene member
		/// <summary>
		/// An auto-property with no change notification, so it is filled by PutData.
		/// </summary>
		public BitmapImage CoverLernmittel { get; set; }
		#endregion
		#endregion
	}
}
