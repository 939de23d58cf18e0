/*
 * WPF validation rule that accepts only non-empty text that parses as an integer between Min and
 * Max inclusive. Any other input gives a failed result carrying a message.
 */
using System;
using System.Globalization;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    public class ValidationRuleZahl : ValidationRule
    {
        public int Min { get; set; }
        public int Max { get; set; }

        public ValidationRuleZahl()
        {
        }

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            int iWert = 0;
            // value is cast to string, so the rule expects string input.
            if (String.IsNullOrEmpty((String)value))
            {
                return new ValidationResult(false, " Feld darf nicht leer sein!");
            }

            try
            {
                if (((String)value).Length > 0)
                    iWert = Int32.Parse((String)value);
            }
            catch (Exception e)
            {
                return new ValidationResult(false, " " + e.Message);
            }

            // Bounds are inclusive and both default to 0. With Min 0 and Max 120, "120" passes and
            // "121" fails; if neither bound is set, only "0" passes.
            if ((iWert < Min) || (iWert > Max))
            {
                return new ValidationResult(false,
                  "Please enter an age in the range: " + Min + "-" + Max + ".");
            }

            return ValidationResult.ValidResult;
        }
    }
}
