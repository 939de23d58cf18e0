/*
 * Edits the reminder e-mail texts and list display flags of an OptionenObj. SetOptionen loads the
 * four stored texts into RichTextBoxes as one-paragraph documents. The save button reads them back
 * as plain text and writes them, together with four flags from the MahnConfigVM DataContext, into
 * that view model's options object. The defaults button refills the editors.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using InventoryBibliothek;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für MahnConfig.xaml
    /// </summary>
    public partial class MahnConfig : Window
    {
        public OptionenObj optionen;
        public MahnConfig()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Mapping: mwEMailtext3 is the female salutation, mwEMailtext4 the male one, mwEMailtext1
        /// the text above the list and mwEMailtext2 the text below it.
        /// </summary>
        public void SetOptionen(OptionenObj u_optionen)
        {
            this.optionen = u_optionen;

            this.anredeWeiblich.Document = GetDocument(this.optionen.mwEMailtext3);
            this.anredeMaennlich.Document = GetDocument(this.optionen.mwEMailtext4);
            this.textOben.Document = GetDocument(this.optionen.mwEMailtext1);
            this.textUnten.Document = GetDocument(this.optionen.mwEMailtext2);
        }

        /// <summary>
        /// Puts the whole string into one Run inside one Paragraph; line breaks in the string stay
        /// inside the Run, and no further paragraphs are built.
        /// </summary>
        private FlowDocument GetDocument(string text)
        {
            // create a new document of flowdocument type
            FlowDocument doc = new FlowDocument();

            // create a paragraph object of paragraph type
            Paragraph para = new Paragraph();

            // add the text to a paragraph object 
            para.Inlines.Add(new Run(text));

            // add the paragraph object to the
            // block collection of the flowdocument type doc
            doc.Blocks.Add(para);

            return doc;
        }

        /// <summary>
        /// Every "\r\n" is removed from the salutations, because the text of a FlowDocument ends
        /// each paragraph with a line break. For example, "Sehr geehrte Frau" would otherwise come
        /// back with "\r\n" attached. The upper and lower texts keep their line breaks.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            ((MahnConfigVM)this.DataContext).optionen.mwEMailtext1 = ConvertRichTextBoxContentsToString(this.textOben);
            ((MahnConfigVM)this.DataContext).optionen.mwEMailtext2 = ConvertRichTextBoxContentsToString(this.textUnten);
            ((MahnConfigVM)this.DataContext).optionen.mwEMailtext3 = ConvertRichTextBoxContentsToString(this.anredeWeiblich).Replace("\r\n", "");
            ((MahnConfigVM)this.DataContext).optionen.mwEMailtext4 = ConvertRichTextBoxContentsToString(this.anredeMaennlich).Replace("\r\n", "");
            ((MahnConfigVM)this.DataContext).optionen.mwPreisLManzeigen = ((MahnConfigVM)this.DataContext).mwPreisLManzeigen;
            ((MahnConfigVM)this.DataContext).optionen.mwZustandLManzeigen = ((MahnConfigVM)this.DataContext).mwZustandLManzeigen;
            ((MahnConfigVM)this.DataContext).optionen.mwIdLManzeigen = ((MahnConfigVM)this.DataContext).mwIdLManzeigen;
            ((MahnConfigVM)this.DataContext).optionen.mwISBNanzeigen = ((MahnConfigVM)this.DataContext).mwISBNanzeigen;
            this.DialogResult = true;
        }

        /// <summary>
        /// Spans the whole document from start to end and returns only its characters, so any
        /// formatting entered in the editor is dropped.
        /// </summary>
        private string ConvertRichTextBoxContentsToString(RichTextBox rtb)
        {
            TextRange textrange =
         new TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd);

            return textrange.Text;
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

        /// <summary>
        /// Only the four editors are reset; the options object changes only when the save button
        /// runs.
        /// </summary>
        private void Button_Click_2(object sender, RoutedEventArgs e)
        {
            this.anredeWeiblich.Document = GetDocument("\nSehr geehrte Frau");
            this.anredeMaennlich.Document = GetDocument("\nSehr geehrter Herr");
            this.textOben.Document = GetDocument("Die Abgabefrist Ihrer geliehenen Lernmittel ist abgelaufen. \nBitte geben Sie nachfolgend aufgeführte Lernmittel zurück:");
            this.textUnten.Document = GetDocument("\nMit freundlichen Grüßen\nIhre Lernmittelverwaltung");
        }

        /// <summary>
        /// Reagieren auf Tastendruck auf Mailfenster
        /// </summary>
        /// <param name="sender">Übergeber</param>
        /// <param name="e">Event</param>
        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            // F1 passes the help page address to Process.Start, which opens it with the system's
            // default handler.
            if (e.Key == Key.F1)
            {
                Process.Start("http://docs.example/doku.php?id=mahnconfig");
            }
        }
    }
}
