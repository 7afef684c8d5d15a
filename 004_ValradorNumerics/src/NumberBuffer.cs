using System;

namespace Valrador.Numerics {
    /// <summary>
    /// A NumberBuffer object contains a number's decimal digits, scale, and sign.
    /// </summary>
    public sealed class NumberBuffer {
        /// <summary>
        /// A flag to determine whether it's hexiadecimal or not
        /// </summary>
        public Boolean IsHexiadecimal;
        /// <summary>
        /// The digits.
        /// </summary>
        public String Digits;
        /// <summary>
        /// The sign of digits
        /// </summary>
        public Boolean IsNonNegative;
        /// <summary>
        /// The scale.
        /// </summary>
        public Int32 Scale;
        /// <summary>
        /// The constructor
        /// </summary>
        public NumberBuffer() {
            // Defaults describe zero: no digits, non-negative, scale 0, decimal.
            this.Digits = "";
            this.IsNonNegative = true;
            this.Scale = 0;
            this.IsHexiadecimal = false;
        }
    }
}
