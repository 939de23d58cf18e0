/*
 * Converts the application's own dialog enums into WPF MessageBox calls and turns the box's result
 * back into a DialogResponse. Each public method maps DialogButton and DialogImage through the
 * private switches, shows a modal box, and (for ShowMessage) translates the MessageBoxResult on
 * the way out. The two ShowException overloads always use a single OK button and the caption
 * "Error". They return Ok without reading what the box returned.
 */
using System;
using System.Windows;
using InventoryBibliothek;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class ModalDialogService : IDialogService
    {
        public ModalDialogService()
        {
            ;
        }

        /// <summary>
        /// Maps the four button sets one to one. Any other value falls back to a single OK button,
        /// so the box can then only report OK or None.
        /// </summary>
        private static MessageBoxButton GetButton(DialogButton button)
        {
            switch (button)
            {
                case DialogButton.Ok:
                    return MessageBoxButton.OK;
                case DialogButton.OkCancel:
                    return MessageBoxButton.OKCancel;
                case DialogButton.YesNo:
                    return MessageBoxButton.YesNo;
                case DialogButton.YesNoCancel:
                    return MessageBoxButton.YesNoCancel;
                default:
                    return MessageBoxButton.OK;
            }
        }

        /// <summary>
        /// Several DialogImage values share one icon: Warning and Exclamation both give
        /// Exclamation, Stop and Hand both give Stop, and None gives Information. Of the listed
        /// values only No produces a box without an icon. Unlisted values show Stop.
        /// </summary>
        private static MessageBoxImage GetImage(DialogImage image)
        {
            switch (image)
            {
                case DialogImage.None:
                    return MessageBoxImage.Information;
                case DialogImage.Error:
                    return MessageBoxImage.Error;
                case DialogImage.Warning:
                    return MessageBoxImage.Exclamation;
                case DialogImage.Stop:
                    return MessageBoxImage.Stop;
                case DialogImage.Information:
                    return MessageBoxImage.Information;
                case DialogImage.No:
                    return MessageBoxImage.None;
                case DialogImage.Question:
                    return MessageBoxImage.Question;
                case DialogImage.Hand:
                    return MessageBoxImage.Stop;
                case DialogImage.Exclamation:
                    return MessageBoxImage.Exclamation;
                default:
                    return MessageBoxImage.Stop;
            }
        }
        /// <summary>
        /// Results outside the five listed ones come back as No, so a caller testing for Yes or Ok
        /// treats them as a refusal.
        /// </summary>
        private static DialogResponse GetResponse(MessageBoxResult result)
        {
            switch (result)
            {
                case MessageBoxResult.Cancel:
                    return DialogResponse.Cancel;
                case MessageBoxResult.No:
                    return DialogResponse.No;
                case MessageBoxResult.None:
                    return DialogResponse.None;
                case MessageBoxResult.OK:
                    return DialogResponse.Ok;
                case MessageBoxResult.Yes:
                    return DialogResponse.Yes;
                default:
                    return DialogResponse.No;
            }
        }

        public DialogResponse ShowException(string message, DialogImage image = DialogImage.Error)
        {
            MessageBox.Show(message, "Error", MessageBoxButton.OK, GetImage(image));
            return DialogResponse.Ok;
        }

        public DialogResponse ShowException(Exception ex, DialogImage image = DialogImage.Error)
        {
            // Only ex.Message is shown; the exception type and stack trace are not displayed.
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, GetImage(image));
            return DialogResponse.Ok;
        }

        /// <summary>
        /// This is the only method whose return value reflects the user's choice. For example,
        /// YesNo with Question returns DialogResponse.Yes when Yes is clicked and DialogResponse.No
        /// when No is clicked.
        /// </summary>
        public DialogResponse ShowMessage(string message, string caption, DialogButton button, DialogImage image)
        {
            return GetResponse(MessageBox.Show(message, caption, GetButton(button), GetImage(image)));
        }
    }
}
