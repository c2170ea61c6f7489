using System;
using System.Globalization;
using System.Windows.Controls;

namespace WpfMelriraControl
{
    /// <summary>
    /// NumericText の入力値検証ルール
    /// </summary>
    /// <remarks>
    /// Passes a whole number within the owner's ValueMin..ValueMax, read at the time of each
    /// check, and fails anything else.
    /// </remarks>
    public class NumericTextValidationRule : ValidationRule
    {
        // 検証対象のコントロール
        private readonly NumericText _numericText;

        public NumericTextValidationRule(NumericText numericText)
        {
            _numericText = numericText;
        }

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            // The text box supplies a string; the check on target update may see the value
            // converted to text the same way, so both are read as text in the binding's culture.
            string text = Convert.ToString(value, cultureInfo);

            long val;
            if (!long.TryParse(text, NumberStyles.Integer, cultureInfo, out val))
            {
                return new ValidationResult(false, "整数を入力してください。");
            }

            if (val < _numericText.ValueMin || _numericText.ValueMax < val)
            {
                return new ValidationResult(false,
                    string.Format(cultureInfo, "{0}～{1}の値を入力してください。", _numericText.ValueMin, _numericText.ValueMax));
            }

            return ValidationResult.ValidResult;
        }
    }
}
