using System.Text;

namespace WpfInventory.BarcodeScanning
{
    /// <summary>
    /// Tells the input of a keyboard-wedge barcode scanner from typing: the scanner sends the
    /// characters of a code in quick succession and ends it with Return. A character that comes
    /// more than MaxKeyInterval milliseconds after the one before starts a new code, and Return
    /// completes a code only when it follows the last character within that interval. Times are
    /// the input events' timestamps (milliseconds).
    /// </summary>
    public class KeyboardWedgeScanner
    {
        private readonly StringBuilder _code = new StringBuilder();
        private int _lastInput;

        public int MaxKeyInterval { get; set; } = 50;

        public void AddText(string text, int timestamp)
        {
            if (_code.Length > 0 && unchecked(timestamp - _lastInput) > MaxKeyInterval)
            {
                _code.Clear();
            }
            _code.Append(text);
            _lastInput = timestamp;
        }

        /// <summary>
        /// Return pressed: the scanned code, or null when the characters before it were typed.
        /// </summary>
        public string Complete(int timestamp)
        {
            string code = _code.Length > 0 && unchecked(timestamp - _lastInput) <= MaxKeyInterval ? _code.ToString() : null;
            _code.Clear();
            return code;
        }
    }
}
