namespace InterfacesService
{
    /// <summary>
    /// Buttons of a message box. The callers spell OK both ways; both names are one button.
    /// </summary>
    public enum DialogButton
    {
        OK,
        OKCancel,
        YesNo,
        YesNoCancel,
        Ok = OK,
        OkCancel = OKCancel
    }

    /// <summary>
    /// Icon of a message box. Info and Message are the information icon.
    /// </summary>
    public enum DialogImage
    {
        None,
        Error,
        Warning,
        Information,
        Question,
        Stop,
        Hand,
        Exclamation,
        Asterisk,
        No,
        Info = Information,
        Message = Information
    }

    /// <summary>
    /// The button the user closed the message box with.
    /// </summary>
    public enum DialogResponse
    {
        None,
        OK,
        Cancel,
        Yes,
        No,
        Ok = OK
    }
}
