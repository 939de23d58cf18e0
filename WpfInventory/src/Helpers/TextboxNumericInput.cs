/*
 * A WPF ValidationRule that checks only the length of the bound value's text against MinimumLength
 * and MaximumLength, and reports ErrorMessage when the length falls outside them. It checks length
 * only, not which characters are typed.
 */
using System.Windows.Controls;
using Entities;
using InventoryDBLib;
using log4net;
using System.Globalization;

namespace WpfInventory.Helpers
{
    public class TextboxNumericInput : ValidationRule
    {
        /// <summary>
        /// A value of -1 disables either bound: no length is below -1, and the maximum applies only
        /// when it is positive.
        /// </summary>
        private int _minimumLength = -1;
        private int _maximumLength = -1;
        private string _errorMessage;

        public int MinimumLength
        {
            get { return _minimumLength; }
            set { _minimumLength = value; }
        }

        public int MaximumLength
        {
            get { return _maximumLength; }
            set { _maximumLength = value; }
        }

        public string ErrorMessage
        {
            get { return _errorMessage; }
            set { _errorMessage = value; }
        }

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            ValidationResult result = new ValidationResult(true, null);

            // Null becomes empty text, so it passes unless MinimumLength is at least 1.
            string inputString = (value ?? string.Empty).ToString();

            if (inputString == null) inputString = string.Empty;


            // Example: with MinimumLength 3 and MaximumLength 5, "12" (length 2) and "123456"
            // (length 6) fail, while "1234" passes.
            if ((inputString.Length < MinimumLength) ||
                (MaximumLength > 0 && inputString.Length > MaximumLength))
            {
                result = new ValidationResult(false, ErrorMessage);
            }

            return result;
        }
    }
}
