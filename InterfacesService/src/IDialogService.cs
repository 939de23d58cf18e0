/*
 * Declares message boxes that return the button the user pressed; OK and no icon are the defaults,
 * and exceptions default to the error icon.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IDialogService
    {
        DialogResponse ShowMessage(string message, string caption, DialogButton button = DialogButton.OK, DialogImage image = DialogImage.None);
        DialogResponse ShowException(string message, DialogImage image = DialogImage.Error);
        DialogResponse ShowException(Exception ex, DialogImage image = DialogImage.Error);
    }
}
