/*
 * Converts between text and a NumberBuffer of digits, scale and sign, following NumberStyles and
 * NumberFormatInfo rules, and renders IFormattableNumber values through standard and custom format
 * strings. ParseNumber makes three passes over the input: leading white space, sign, parenthesis
 * and currency tokens; then digits with decimal and group separators plus an optional exponent;
 * then trailing tokens. Format reads a single letter with optional digits as a standard format,
 * asks the value for a NumberBuffer, and lays the digits out itself or through the currency,
 * number and percent pattern helpers, which group integer digits with SeparateString. Any other
 * format string is split on unquoted semicolons into up to three CustomFormatSection objects. Each
 * section prescans its text when constructed, and its Fill method later writes the digits into the
 * section's placeholders.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Globalization;

namespace Valrador.Numerics {
    /// <summary>
    /// Number Converter and Formatter
    /// </summary>
    public sealed class NumberFormatter {
        /// <summary>
        /// ParseNumber accepts these as leading or trailing white space when the style allows it:
        /// tab, line feed, vertical tab, form feed, carriage return and space.
        /// </summary>
        private static String WhiteSpaces = "\t\n\x0B\x0C\x0D ";
        /// <summary>
        /// The position of a character in this string is also its digit value, which the exponent
        /// loop in ParseNumber uses to build the exponent.
        /// </summary>
        private static String DigitChars = "0123456789";
        /// <summary>
        /// Consulted only under AllowHexSpecifier; both cases are listed because ParseNumber
        /// lowercases Digits at the end.
        /// </summary>
        private static String HexChars = "abcdefABCDEF";
        /// <summary>
        /// Holds one section of a custom format such as "#,##0.00". The constructor scans the
        /// section once so Format knows, before any digits exist, whether to request exponential
        /// digits (IsExponentialFormat) and how many (Precision). Fill then walks the same text
        /// again and emits literals, separators and digits.
        /// </summary>
        private class CustomFormatSection {
            private String _format;
            /// <summary>
            /// Set by the first E or e followed by 0, -0 or +0; in every other case an E is plain
            /// literal text.
            /// </summary>
            private Boolean _isexponential;
            /// <summary>
            /// Each % multiplies the value by 100, so it moves the decimal position two places
            /// right.
            /// </summary>
            private Int32 _percentcount;
            /// <summary>
            /// Scaling commas: commas left between the last integer placeholder and the '.' or the
            /// section end. Each one divides the value by 1000.
            /// </summary>
            private Int32 _commacount;
            /// <summary>
            /// True when a comma sits between two integer placeholders, as in "#,##0"; Fill then
            /// inserts NumberGroupSeparator according to NumberGroupSizes.
            /// </summary>
            private Boolean _groupseparator;
            /// <summary>
            /// Counts the '#' and '0' placeholders before the first '.', excluding exponent zeros;
            /// the count after the '.' goes in _lowerdigit.
            /// </summary>
            private Int32 _upperdigit;
            private Int32 _lowerdigit;
            /// <summary>
            /// _firstzeropos and _lastzeropos are the indexes of the first and last '0'
            /// placeholders. Fill prints padding zeros in the integer part only from _firstzeropos
            /// on, and prints trailing fraction zeros or a bare separator only up to _lastzeropos.
            /// </summary>
            private Int32 _lastzeropos;
            private Int32 _firstzeropos;
            /// <summary>
            /// For "#,##0.00" the scan gives _upperdigit 4, _lowerdigit 2, _groupseparator true,
            /// _commacount 0, _firstzeropos 4 and _lastzeropos 7.
            /// </summary>
            public CustomFormatSection(String formatstring) {
                _format = formatstring;
                // separation marks that the first '.' has been passed; digitzero marks that an
                // integer placeholder has been seen.
                bool separation = false;
                bool digitzero = false;
                // Holds commas seen after an integer placeholder. They become grouping if another
                // placeholder follows, or scaling if the '.' or the section end comes first.
                int commacount_preserve = 0;

                _upperdigit = 0;
                _lowerdigit = 0;
                _percentcount = 0;
                _commacount = 0;
                _groupseparator = false;
                _isexponential = false;
                // Sentinels for a section with no '0': _firstzeropos sits past every index and
                // _lastzeropos before every index.
                _firstzeropos = _format.Length;
                _lastzeropos = -1;
                for (int i = 0; i < _format.Length; i++) {
                    Char ch = _format[i];
                    switch (ch) {
                        // The escaped character is skipped so it is never counted as a
                        // placeholder, sign or separator.
                        case '\\':
                            i++;
                            continue;

                        // Skips to the matching quote. Format appends a closing quote to an
                        // unterminated one, so this loop finds a match.
                        case '"':
                        case '\'':
                            i++;
                            while (_format[i] != ch) {
                                i++;
                            }
                            continue;

                        case '%':
                            _percentcount++;
                            continue;

                        // Only the first valid marker counts. The optional sign is stepped over,
                        // and the exponent's zeros are skipped so they are not counted as mantissa
                        // placeholders.
                        case 'E':
                        case 'e':
                            if (!_isexponential && i < _format.Length - 1) {
                                if (_format[i + 1] == '0') {
                                    _isexponential = true;
                                }
                                if (_format[i + 1] == '-' && i < _format.Length - 2 && _format[i + 2] == '0') {
                                    _isexponential = true;
                                    i++;
                                }
                                if (_format[i + 1] == '+' && i < _format.Length - 2 && _format[i + 2] == '0') {
                                    _isexponential = true;
                                    i++;
                                }
                                if (_isexponential) {
                                    for (; i + 1 < _format.Length && _format[i + 1] == '0'; i++);
                                }
                            }
                            continue;

                        // Only the first '.' splits the section; any later '.' is ignored here.
                        // Commas still pending at this point become scaling commas.
                        case '.':
                            if (!separation) {
                                if (commacount_preserve > 0) {
                                    _commacount = commacount_preserve;
                                }
                                separation = true;
                            }
                            continue;

                        // Both '#' and '0' take a digit; only the positions of '0' are recorded,
                        // because those bound where zeros are padded.
                        case '#':    // fallthrough
                        case '0':
                            if (ch == '0') {
                                if (_firstzeropos > i) {
                                    _firstzeropos = i;
                                }
                                if (_lastzeropos < i) {
                                    _lastzeropos = i;
                                }
                            }
                            if (!separation) {
                                _upperdigit++;
                                // A placeholder after pending commas turns them into a grouping
                                // request and clears them. So "#,##0" groups, while the commas in
                                // "0,," survive to scale by a million.
                                if (digitzero) {
                                    if (commacount_preserve > 0) {
                                        _groupseparator = true;
                                        commacount_preserve = 0;
                                    }
                                    continue;
                                }
                                digitzero = true;
                                continue;
                            } else {
                                _lowerdigit++;
                                continue;
                            }

                        // Commas before the first placeholder and commas after the '.' count for
                        // neither grouping nor scaling.
                        case ',':
                            if (!separation) {
                                if (digitzero) {
                                    commacount_preserve++;
                                }
                            }
                            continue;
                    }
                }
                // With no '.', commas at the end of the integer part are scaling commas, and
                // _lastzeropos is moved to the end of the section.
                if (!separation) {
                    if (commacount_preserve > 0) {
                        _commacount = commacount_preserve;
                    }
                    _lastzeropos = _format.Length;
                    separation = true;
                }
            }
            /// <summary>
            /// Format passes this flag to ToDecimalDigits so the value produces digits in the
            /// layout Fill expects.
            /// </summary>
            public Boolean IsExponentialFormat {
                get {
                    return _isexponential;
                }
            }
            /// <summary>
            /// Gives the digit count Format requests. In exponential mode it is every mantissa
            /// placeholder. Otherwise it is the fraction placeholders plus 2 for each % minus 3 for
            /// each scaling comma: "0.0%" gives 3 and "0,," gives -6.
            /// </summary>
            public Int32 Precision {
                get {
                    if (_isexponential) {
                        return _upperdigit + _lowerdigit;
                    }
                    return _lowerdigit + _percentcount * 2 - _commacount * 3;
                }
            }
            /// <summary>
            /// number holds digits without a point, and decimalposition says how many of them lie
            /// left of the point, matching a NumberBuffer's Digits and Scale. Example: number "123"
            /// at position 1 under "0%" becomes position 3 and prints "123%".
            /// </summary>
            public String Fill(String number, Int32 decimalposition, NumberFormatInfo info) {
                // Trailing zeros carry no value; fraction '0' placeholders pad the output again
                // later.
                while (number.Length > 0 && number[number.Length - 1] == '0') {
                    number = number.Substring(0, number.Length - 1);
                }
                // Applies the same percent and comma shifts that Precision used, so the digit
                // count and the decimal position agree.
                decimalposition += _percentcount * 2 - _commacount * 3;
                // In fixed mode the number is padded so the point falls inside it. Example: "5" at
                // position -2 becomes "005" at position 0, which is 0.005.
                if (!_isexponential) {
                    if (number.Length == 0) {
                        decimalposition = 0;
                    }
                    if (decimalposition < 0) {
                        number = new String('0', -decimalposition) + number;
                        decimalposition = 0;
                    }
                    if (number.Length < decimalposition) {
                        number = number + new String('0', decimalposition - number.Length);
                    }
                }


                // upperused counts digits taken from number across both parts. lowerused counts
                // integer placeholders consumed. exponent is 0 before a marker, 1 after E0 or E-0
                // (sign shown only when negative) and 2 after E+0 (sign always shown).
                StringBuilder sb = new StringBuilder();
                Int32 index;
                Int32 upperused = 0;
                Int32 lowerused = 0;
                Int32 exponent = 0;
                Boolean separation = false;
                for (index = 0; index < _format.Length; index++) {
                    Char ch = _format[index];
                    switch (ch) {
                        // Commas never print here; grouping separators come only from
                        // NeedSeparator.
                        case ',':
                            continue;

                        // Escaped and quoted characters are copied literally, without the
                        // backslash or the quotes.
                        case '\\':
                            index++;
                            sb.Append(_format[index]);
                            continue;

                        case '"':    // fallthrough
                        case '\'':
                            index++;
                            while (_format[index] != ch) {
                                sb.Append(_format[index]);
                                index++;
                            }
                            continue;

                        case '%':
                            sb.Append(info.PercentSymbol);
                            continue;

                        // The letter is always copied. With a valid marker, the exponent is
                        // decimalposition minus _upperdigit, because that many digits stand left
                        // of the point. Example: "123" at position 3 under "0.00E+00" gives
                        // "1.23E+02".
                        case 'E':
                        case 'e':
                            sb.Append(ch);
                            if (exponent == 0 && index < _format.Length - 1) {
                                if (_format[index + 1] == '0') {
                                    exponent = 1;
                                }
                                if (_format[index + 1] == '-' && index < _format.Length - 2 && _format[index + 2] == '0') {
                                    exponent = 1;
                                    index++;
                                }
                                if (_format[index + 1] == '+' && index < _format.Length - 2 && _format[index + 2] == '0') {
                                    exponent = 2;
                                    index++;
                                }
                                if (exponent == 1) {
                                    Int32 i = index;
                                    for (; index + 1 < _format.Length && _format[index + 1] == '0'; index++);
                                    // The exponent's zero count sets its minimum width, capped at
                                    // 10 digits.
                                    String formatstring = new String('0', (index - i > 10 ? 10 : index - i));
                                    sb.Append((decimalposition - _upperdigit).ToString(formatstring + ";" + info.NegativeSign + formatstring));
                                } else if (exponent == 2) {
                                    Int32 i = index;
                                    for (; index + 1 < _format.Length && _format[index + 1] == '0'; index++);
                                    String formatstring = new String('0', (index - i > 10 ? 10 : index - i));
                                    sb.Append((decimalposition - _upperdigit).ToString(info.PositiveSign + formatstring + ";" + info.NegativeSign + formatstring));
                                }
                            }
                            continue;

                        case '.':
                            // The separator prints if digits remain or if a '0' placeholder
                            // follows it, so "#.##" applied to 5 prints "5" with no point.
                            if (_isexponential) {
                                if (!separation) {
                                    if (upperused >= number.Length) {
                                        if (index <= _lastzeropos) {
                                            sb.Append(info.NumberDecimalSeparator);
                                        }
                                    } else {
                                        sb.Append(info.NumberDecimalSeparator);
                                    }
                                    separation = true;
                                }
                            } else {
                                if (!separation) {
                                    // Integer digits that outnumber the remaining placeholders are
                                    // flushed before the point. For ".00" this puts all integer
                                    // digits here.
                                    while ((_upperdigit - lowerused) < (decimalposition - upperused)) {
                                        sb.Append(number, upperused, 1);
                                        upperused++;
                                        if (_groupseparator && NeedSeparator(decimalposition - upperused, info.NumberGroupSizes)) {
                                            sb.Append(info.NumberGroupSeparator);
                                        }
                                    }
                                    if (upperused >= number.Length) {
                                        if (index <= _lastzeropos) {
                                            sb.Append(info.NumberDecimalSeparator);
                                        }
                                    } else {
                                        sb.Append(info.NumberDecimalSeparator);
                                    }
                                    separation = true;
                                }
                            }
                            continue;

                        // In exponential mode the integer placeholders always print, with '0' once
                        // digits run out, even for '#'. Fraction placeholders print a missing
                        // digit as '0' only up to the last '0'.
                        case '#':
                        case '0':
                            if (_isexponential) {
                                if (!separation) {
                                    if (upperused >= number.Length) {
                                        sb.Append('0');
                                    } else {
                                        sb.Append(number, upperused, 1);
                                    }
                                    upperused++;
                                    if (_groupseparator && NeedSeparator(_upperdigit - upperused, info.NumberGroupSizes)) {
                                        sb.Append(info.NumberGroupSeparator);
                                    }
                                } else {
                                    if (upperused >= number.Length) {
                                        if (index <= _lastzeropos) {
                                            sb.Append('0');
                                        }
                                    } else {
                                        sb.Append(number, upperused, 1);
                                    }
                                    upperused++;
                                }
                            } else {
                                if (!separation) {
                                    // The first integer placeholder also absorbs overflow digits:
                                    // "00" applied to 12345 at position 5 writes "123" here, then
                                    // "4" and "5".
                                    while ((_upperdigit - lowerused) < (decimalposition - upperused)) {
                                        sb.Append(number, upperused, 1);
                                        upperused++;
                                        if (_groupseparator && NeedSeparator(decimalposition - upperused, info.NumberGroupSizes)) {
                                            sb.Append(info.NumberGroupSeparator);
                                        }
                                    }
                                    // While more placeholders remain than integer digits, this
                                    // placeholder is empty and prints '0' only from the first '0'
                                    // on. So 42 prints "00042" under "00000" but "42" under
                                    // "#####".
                                    if ((_upperdigit - lowerused) > (decimalposition - upperused)) {
                                        lowerused++;
                                        if (index >= _firstzeropos) {
                                            sb.Append('0');
                                            if (_groupseparator && NeedSeparator(_upperdigit - lowerused, info.NumberGroupSizes)) {
                                                sb.Append(info.NumberGroupSeparator);
                                            }
                                        }
                                    } else {
                                        sb.Append(number, upperused, 1);
                                        upperused++;
                                        lowerused++;
                                        if (_groupseparator && NeedSeparator(_upperdigit - lowerused, info.NumberGroupSizes)) {
                                            sb.Append(info.NumberGroupSeparator);
                                        }
                                    }
                                } else {
                                    // Fraction digits print in order. Once they run out, a '0' is
                                    // printed only up to the last '0' placeholder, so "0.0#"
                                    // applied to 1.5 prints "1.5".
                                    if (upperused >= number.Length) {
                                        if (index <= _lastzeropos) {
                                            sb.Append('0');
                                        }
                                    } else {
                                        sb.Append(number, upperused, 1);
                                    }
                                    upperused++;
                                }
                            }
                            continue;
                    }
                    // Any character not handled above is literal text.
                    sb.Append(ch);
                }
                return sb.ToString();
            }
            /// <summary>
            /// Returns whether a group separator follows a position with digit integer digits still
            /// to its right. All sizes except the last apply once, counting outward from the point;
            /// the last repeats, and a last size of 0 stops grouping. With sizes {3,2}, positions
            /// 3, 5 and 7 give true and 4 gives false.
            /// </summary>
            private Boolean NeedSeparator(Int32 digit, Int32[] sizes) {
                // No sizes means no grouping, and a position of 0 is the end of the integer part,
                // where a separator never belongs.
                if (sizes.Length == 0 || digit == 0) {
                    return false;
                }
                Int32 size = 0; ;
                for (Int32 sizeIndex = 0; sizeIndex < sizes.Length - 1; sizeIndex++) {
                    size += sizes[sizeIndex];
                    if (digit < size) {
                        return false;
                    } else if (digit == size) {
                        return true;
                    }
                }
                // A final size of 0 also keeps the modulo below from dividing by zero.
                if (sizes[sizes.Length - 1] == 0) {
                    return false;
                }
                return (((digit - size) % sizes[sizes.Length - 1]) == 0);
            }
        }
        /// <summary>
        /// Converts the string representation of a number to a NumberBuffer equivalent.
        /// This function converts the string representation of a number in a specified style to a NumberBuffer.
        /// If the string is empty or in an invalid style, the function returns null.
        /// </summary>
        /// <param name="s">The string representation of a number</param>
        /// <param name="style">A combination of bit flags that indicate the allowed style format of s</param>
        /// <param name="info">An object that contains culture-specific format information about s</param>
        /// <returns>A NumberBuffer corresponds to the number contained in the specified string if the conversion succeeds, null if it fails.</returns>
        public static NumberBuffer ParseNumber(String s, NumberStyles style, NumberFormatInfo info) {
            // Scale counts the significant integer digits. Zeros between the point and the first
            // significant digit lower it, and an exponent shifts it. "120.5" gives Digits "1205"
            // with Scale 3, and "0.0012" gives "12" with Scale -2.
            NumberBuffer buffer = new NumberBuffer();
            buffer.IsHexiadecimal = ((style & NumberStyles.AllowHexSpecifier) != 0);
            bool bSign = false;
            bool bCurrency = false;
            // bLeadingZero turns true at the first nonzero digit, so every zero after that point
            // is kept as a significant digit.
            bool bLeadingZero = false;
            // True while an opening '(' is waiting for its ')'; it also counts as the sign, so no
            // other sign may appear.
            bool bParensisNegativeNumberPattern = false;
            bool bDigits = false;
            bool bDecimal = false;
            StringBuilder digit = new StringBuilder();
            int i = 0;
            // Leading tokens may come in any order, each at most once. White space after a sign is
            // accepted only after a currency symbol, or when NumberNegativePattern is 2, the "- n"
            // layout.
            while (i < s.Length) {
                if ((style & NumberStyles.AllowLeadingWhite) != 0 && (WhiteSpaces.IndexOf(s[i]) >= 0)) {
                    if (!bSign || bCurrency || info.NumberNegativePattern == 2) {
                        i++;
                        continue;
                    }
                }
                if ((style & NumberStyles.AllowLeadingSign) != 0 && !bSign) { //General number formats
                    if (String.CompareOrdinal(s, i, info.PositiveSign, 0, info.PositiveSign.Length) == 0) {
                        bSign = true;
                        i += info.PositiveSign.Length;
                        continue;
                    } else if (String.CompareOrdinal(s, i, info.NegativeSign, 0, info.NegativeSign.Length) == 0) {
                        bSign = true;
                        buffer.IsNonNegative = false;
                        i += info.NegativeSign.Length;
                        continue;
                    }
                }
                // A '(' marks the number negative and must be matched by a ')' in the trailing
                // pass.
                if ((style & NumberStyles.AllowParentheses) != 0 && s[i] == '(' && !bSign) { //Parentheses negative value such as (123).
                    bSign = true;
                    bParensisNegativeNumberPattern = true;
                    buffer.IsNonNegative = false;
                    i++;
                } else if ((style & (NumberStyles.AllowCurrencySymbol)) != 0 && String.CompareOrdinal(s, i, info.CurrencySymbol, 0, info.CurrencySymbol.Length) == 0 && !bCurrency) {
                    bCurrency = true;
                    i += info.CurrencySymbol.Length;
                } else {
                    // The first unrecognised character ends the leading pass; the digit pass
                    // starts at that character.
                    break;
                }
            }

            // Group separators are accepted only after a digit and before the point, and their
            // spacing is not checked. Only one decimal separator is accepted.
            while (i < s.Length) {
                if (DigitChars.IndexOf(s[i]) >= 0 || (((style & NumberStyles.AllowHexSpecifier) != 0) && HexChars.IndexOf(s[i]) >= 0)) {
                    bDigits = true;
                    if (bLeadingZero || s[i] != '0') {
                        digit.Append(s[i]);
                        if (!bDecimal) {
                            buffer.Scale++;
                        }
                        bLeadingZero = true;
                    } else if (bDecimal) {
                        // A zero after the point but before any significant digit moves the scale
                        // down instead of being stored.
                        buffer.Scale--;
                    }
                    i++;
                    continue;
                } else if ((style & NumberStyles.AllowDecimalPoint) != 0 && !bDecimal) {
                    // With AllowCurrencySymbol the currency separator is tried first. The number
                    // separator is then accepted only if no currency symbol has appeared.
                    if ((style & NumberStyles.AllowCurrencySymbol) != 0 && String.CompareOrdinal(s, i, info.CurrencyDecimalSeparator, 0, info.CurrencyDecimalSeparator.Length) == 0) {
                        bDecimal = true;
                        i += info.CurrencyDecimalSeparator.Length;
                        continue;
                    } else if (!bCurrency && String.CompareOrdinal(s, i, info.NumberDecimalSeparator, 0, info.NumberDecimalSeparator.Length) == 0) {
                        bDecimal = true;
                        i += info.NumberDecimalSeparator.Length;
                        continue;
                    }
                }
                if ((style & NumberStyles.AllowThousands) != 0 && bDigits && !bDecimal) {
                    if ((style & NumberStyles.AllowCurrencySymbol) != 0 && String.CompareOrdinal(s, i, info.CurrencyGroupSeparator, 0, info.CurrencyGroupSeparator.Length) == 0) {
                        i += info.CurrencyGroupSeparator.Length;
                        continue;
                    } else if (!bCurrency && String.CompareOrdinal(s, i, info.NumberGroupSeparator, 0, info.NumberGroupSeparator.Length) == 0) {
                        i += info.NumberGroupSeparator.Length;
                        continue;
                    }
                }
                break;
            }
            // At least one digit is required. "0" passes this check even though it stores no
            // digit.
            if (!bDigits) {
                return null;
            }
            // The exponent needs at least one digit after the optional sign. Otherwise i stays on
            // the E, and the leftover check rejects the input. "1.5e3" gives Digits "15" with
            // Scale 4.
            if ((style & NumberStyles.AllowExponent) != 0 && i < s.Length - 1 && (s[i] == 'E' || s[i] == 'e')) { //Exponent
                Int32 shift = 0;
                Int32 sign = 1;
                Int32 index = i + 1;
                if (String.CompareOrdinal(s, index, info.PositiveSign, 0, info.PositiveSign.Length) == 0) {
                    index += info.PositiveSign.Length;
                } else if (String.CompareOrdinal(s, index, info.NegativeSign, 0, info.NegativeSign.Length) == 0) {
                    sign = -1;
                    index += info.NegativeSign.Length;
                }
                if (index < s.Length && DigitChars.IndexOf(s[index]) >= 0) {
                    i = index;
                    for (; i < s.Length && DigitChars.IndexOf(s[i]) >= 0; i++) {
                        shift = shift * 10 + DigitChars.IndexOf(s[i]);
                    }
                    buffer.Scale += shift * sign;
                }
            }

            // Trailing pass: white space, one sign if none was seen, the ')' closing an open '(',
            // and one currency symbol.
            while (i < s.Length) {
                if ((style & NumberStyles.AllowTrailingWhite) != 0 && WhiteSpaces.IndexOf(s[i]) >= 0) {
                    i++;
                    continue;
                }
                if ((style & NumberStyles.AllowTrailingSign) != 0 && !bSign) {  //General number formats.
                    if (String.CompareOrdinal(s, i, info.PositiveSign, 0, info.PositiveSign.Length) == 0) {
                        bSign = true;
                        i += info.PositiveSign.Length;
                        continue;
                    } else if (String.CompareOrdinal(s, i, info.NegativeSign, 0, info.NegativeSign.Length) == 0) {
                        bSign = true;
                        buffer.IsNonNegative = false;
                        i += info.NegativeSign.Length;
                        continue;
                    }
                }
                if (s[i] == ')' && bParensisNegativeNumberPattern != false) {  //Parenses negative number pattern.
                    bParensisNegativeNumberPattern = false;
                    i++;
                    continue;
                } else if ((style & NumberStyles.AllowCurrencySymbol) != 0 && String.CompareOrdinal(s, i, info.CurrencySymbol, 0, info.CurrencySymbol.Length) == 0 && !bCurrency) {
                    bCurrency = true;
                    i += info.CurrencySymbol.Length;
                    continue;
                }
                break;
            }
            // A '(' without a matching ')', or any unconsumed character, makes the whole parse
            // fail with null.
            if (bParensisNegativeNumberPattern) {
                return null;
            }
            if (i < s.Length) {
                return null;
            }
            // Zero has no scale: the zeros after the decimal point lower it only before a digit.
            if (digit.Length == 0) {
                buffer.Scale = 0;
            }
            // Hex letters are lowercased so either case yields the same Digits.
            buffer.Digits = digit.ToString().ToLower();
            return buffer;
        }
        /// <summary>
        /// Formats the specified number by using the specified format and NumberFormatInfo.
        /// </summary>
        /// <param name="value">The Number to format.</param>
        /// <param name="format">A numeric format string.</param>
        /// <param name="info">An object that supplies culture-specific formatting information about this instance.</param>
        /// <returns>The string representation of the value of this instance as specified by the format and info parameters.</returns>
        public static String Format(IFormattableNumber value, String format, NumberFormatInfo info) {
            // Sections before a ';' are cut from originalformat, while the last section is cut
            // from format, which the splitter may trim or extend.
            String originalformat = "";
            String standardformatchar = "";
            Int32 precision = 0;

            CustomFormatSection positive = null;
            CustomFormatSection negative = null;
            CustomFormatSection zero = null;

            originalformat = format;
            if (format == null || format.Length == 0) {
                format = "G";
            }

            // Only a single letter with optional digits counts as a standard format, in either
            // case. Anything else, such as "G5x", is treated as custom. A missing precision
            // becomes -1.
            Match match = Regex.Match(format, "^(?<format>[cdefgnprx])(?<precision>[0-9]*)$", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
            if (match.Success) {    //Standard Number format
                standardformatchar = match.Groups["format"].Value;
                if (match.Groups["precision"].Value.Length == 0) {
                    precision = -1; //Default precision.
                } else {
                    precision = Int32.Parse(match.Groups["precision"].Value);
                }
            } else {
                standardformatchar = "";
                precision = -1;

                String[] formatlist = new String[3];
                Int32 i = 0;
                Int32 section = 0;
                Int32 start = 0;

                // The loop splits on ';' outside quotes and escapes. A third ';' ends the scan, so
                // it and the text after it are ignored. "#;(#);'zero'" yields three sections.
                for (i = 0; i < format.Length; i++) {
                    Char c = format[i];
                    if (c == '\\') {
                        // A lone trailing backslash escapes nothing and is dropped.
                        if (i == format.Length - 1) {
                            format = format.Substring(0, format.Length - 1);
                            i = format.Length;
                            break;
                        } else {
                            i++;
                        }
                    } else if (c == '"' || c == '\'') {
                        i++;
                        while (i < format.Length && format[i] != c) {
                            i++;
                        }
                        // An unterminated quote gets a closing quote appended, so the section
                        // scanners find a match.
                        if (i == format.Length) {
                            format += c;
                        }
                    } else if (c == ';') {
                        if (section >= 2) {
                            break;
                        }
                        formatlist[section] = originalformat.Substring(start, i - start);
                        section++;
                        start = i + 1;
                    }
                }
                formatlist[section] = format.Substring(start, i - start);

                if (section == 0) {
                    positive = new CustomFormatSection(formatlist[0]);
                } else if (section == 1) {
                    positive = new CustomFormatSection(formatlist[0]);
                    negative = new CustomFormatSection(formatlist[1]);
                } else {
                    positive = new CustomFormatSection(formatlist[0]);
                    negative = new CustomFormatSection(formatlist[1]);
                    zero = new CustomFormatSection(formatlist[2]);

                }
            }
            if (standardformatchar.ToLower() == "c") {    //Currency
                if (precision < 0) {
                    precision = info.CurrencyDecimalDigits;
                }
                NumberBuffer buffer = value.ToDecimalDigits(false, precision);
                if (buffer.Digits.Length < buffer.Scale + precision) {
                    buffer.Digits = buffer.Digits + new String('0', buffer.Scale + precision - buffer.Digits.Length);
                }
                return FormatCurrencyPattern(buffer.Digits, buffer.Scale, buffer.IsNonNegative, info);
            } else if (standardformatchar.ToLower() == "d") {   //Decimal
                // "D" takes whole numbers only and left-pads with zeros to precision, at least 1.
                // A buffer that still has digits past Scale throws. Example: 42 under "D5" prints
                // "00042".
                if (precision <= 0) {
                    precision = 1;
                }
                NumberBuffer buffer = value.ToDecimalDigits(false, 0);
                if (buffer.Digits.Length < buffer.Scale) {
                    buffer.Digits = buffer.Digits + new String('0', buffer.Scale - buffer.Digits.Length);
                }
                if (buffer.Digits.Length > buffer.Scale) {
                    throw new FormatException();
                }
                if (buffer.Digits.Length < precision) {
                    buffer.Digits = new String('0', precision - buffer.Digits.Length) + buffer.Digits;
                }
                if (!buffer.IsNonNegative) {
                    buffer.Digits = info.NegativeSign + buffer.Digits;
                }
                return buffer.Digits;
            } else if (standardformatchar.ToLower() == "e") {   //Exponential
                // "E" asks for precision + 1 significant digits and puts one digit before the
                // separator. The exponent is Scale - 1 with a sign and at least three digits, and
                // the letter keeps the case of the format. Digits "123" with Scale 4 under "E2"
                // print "1.23E+003".
                if (precision < 0) {
                    precision = 6;
                }
                NumberBuffer buffer = value.ToDecimalDigits(true, precision + 1);
                if (buffer.Digits.Length < precision + 1) {
                    buffer.Digits = buffer.Digits + new String('0', precision + 1 - buffer.Digits.Length);
                }
                if (precision > 0) {
                    buffer.Digits = buffer.Digits.Substring(0, 1) + info.NumberDecimalSeparator + buffer.Digits.Substring(1);
                }
                buffer.Digits = buffer.Digits + standardformatchar + (buffer.Scale - 1).ToString("\\" + info.PositiveSign + "000;\\" + info.NegativeSign + "000", CultureInfo.InvariantCulture);
                if (!buffer.IsNonNegative) {
                    buffer.Digits = info.NegativeSign + buffer.Digits;
                }
                return buffer.Digits;
            } else if (standardformatchar.ToLower() == "f") {   //Fixed Point
                // "F" pads with zeros to Scale + precision digits and inserts the separator after
                // Scale digits when precision is positive.
                if (precision < 0) {
                    precision = info.NumberDecimalDigits;
                }
                NumberBuffer buffer = value.ToDecimalDigits(false, precision);
                if (buffer.Digits.Length < buffer.Scale + precision) {
                    buffer.Digits = buffer.Digits + new String('0', buffer.Scale + precision - buffer.Digits.Length);
                }
                if (precision > 0) {
                    buffer.Digits = buffer.Digits.Substring(0, buffer.Scale) + info.NumberDecimalSeparator + buffer.Digits.Substring(buffer.Scale, buffer.Digits.Length - buffer.Scale);
                }
                if (!buffer.IsNonNegative) {
                    buffer.Digits = info.NegativeSign + buffer.Digits;
                }
                return buffer.Digits;
            } else if (standardformatchar.ToLower() == "g") {   //General
                // "G" uses fixed notation when the exponent Scale - 1 lies from -4 to precision -
                // 1, and exponential notation otherwise. A precision of 0 or none falls back to
                // value.DefaultGeneralFormatPrecision.
                if (precision <= 0) {
                    precision = value.DefaultGeneralFormatPrecision;
                }
                NumberBuffer buffer = value.ToDecimalDigits(true, precision);
                if (buffer.Scale - 1 > -5 && buffer.Scale - 1 < precision) {     //Fixed Point
                    // In fixed notation, trailing zeros are dropped and the integer part is padded
                    // back to Scale. The separator appears only if fraction digits remain, and
                    // empty Digits print "0".
                    while (buffer.Digits.Length > 0 && buffer.Digits[buffer.Digits.Length - 1] == '0') {
                        buffer.Digits = buffer.Digits.Substring(0, buffer.Digits.Length - 1);
                    }
                    if (buffer.Digits.Length < buffer.Scale) {
                        buffer.Digits = buffer.Digits + new String('0', buffer.Scale - buffer.Digits.Length);
                    }
                    if (buffer.Digits.Length > buffer.Scale) {
                        buffer.Digits = buffer.Digits.Substring(0, buffer.Scale) + info.NumberDecimalSeparator + buffer.Digits.Substring(buffer.Scale, buffer.Digits.Length - buffer.Scale);
                    }
                    if (buffer.Digits.Length == 0) {
                        buffer.Digits = "0";
                    }
                } else {    //Exponential
                    // In exponential notation, zeros are kept out to precision digits and the
                    // exponent has at least two digits. Digits "15" with Scale 21 at precision 15
                    // print "1.50000000000000E+20".
                    if (buffer.Digits.Length < precision) {
                        buffer.Digits = buffer.Digits + new String('0', precision - buffer.Digits.Length);
                    }
                    if (buffer.Digits.Length > 1) {
                        buffer.Digits = buffer.Digits.Substring(0, 1) + info.NumberDecimalSeparator + buffer.Digits.Substring(1);
                    }
                    if (standardformatchar == "g") {
                        buffer.Digits = buffer.Digits + "e";
                    } else {
                        buffer.Digits = buffer.Digits + "E";
                    }
                    buffer.Digits = buffer.Digits + (buffer.Scale - 1).ToString("\\" + info.PositiveSign + "00;\\" + info.NegativeSign + "00", CultureInfo.InvariantCulture);
                }
                if (!buffer.IsNonNegative) {
                    buffer.Digits = info.NegativeSign + buffer.Digits;
                }
                return buffer.Digits;
            } else if (standardformatchar.ToLower() == "n") { //Number
                // "N" is "F" with grouping and NumberNegativePattern applied by
                // FormatNumberPattern.
                if (precision < 0) {
                    precision = info.NumberDecimalDigits;
                }
                NumberBuffer buffer = value.ToDecimalDigits(false, precision);
                if (buffer.Digits.Length < buffer.Scale + precision) {
                    buffer.Digits = buffer.Digits + new String('0', buffer.Scale + precision - buffer.Digits.Length);
                }
                return FormatNumberPattern(buffer.Digits, buffer.Scale, buffer.IsNonNegative, info);
            } else if (standardformatchar.ToLower() == "p") { //Percentage
                // Passes precision + 2 as the digit count, then adds 2 to Scale; this moves the
                // point two places right, multiplying the value by 100.
                if (precision < 0) {
                    precision = info.CurrencyDecimalDigits;
                }
                NumberBuffer buffer = value.ToDecimalDigits(false, precision + 2);
                buffer.Scale += 2;
                if (buffer.Digits.Length < buffer.Scale + precision) {
                    buffer.Digits = buffer.Digits + new String('0', buffer.Scale + precision - buffer.Digits.Length);
                }
                return FormatPercentPattern(buffer.Digits, buffer.Scale, buffer.IsNonNegative, info);
            } else if (standardformatchar.ToLower() == "r") {   //roundtrip
                // "R" is produced entirely by the value.
                return value.ToRoundtripDigits(info);
            } else if (standardformatchar.ToLower() == "x") {   //Hexadecimal
                // The letter's case picks the hex case. Zeros are padded on the left up to
                // precision; the default precision of -1 pads nothing.
                String result = value.ToHexadecimalString((standardformatchar == "X"));
                if (result.Length < precision) {
                    result = new String('0', precision - result.Length) + result;
                }
                return result;
            } else if (standardformatchar == "") {    //Custom
                // A positive value uses the first section. A negative value uses the second
                // section or, without one, the first section prefixed with NegativeSign. Either
                // falls through to the zero handling below when its digits are all zeros and a
                // third section exists.
                Int32 sign = value.GetSign();
                NumberBuffer displaybuffer;
                if (sign > 0) {
                    displaybuffer = value.ToDecimalDigits(positive.IsExponentialFormat, positive.Precision);
                    while (displaybuffer.Digits.Length > 0 && displaybuffer.Digits[displaybuffer.Digits.Length - 1] == '0') {
                        displaybuffer.Digits = displaybuffer.Digits.Substring(0, displaybuffer.Digits.Length - 1);
                    }
                    if (zero == null || displaybuffer.Digits != "") {
                        return positive.Fill(displaybuffer.Digits, displaybuffer.Scale, info);
                    }
                } else if (sign < 0) {
                    if (negative != null) {
                        displaybuffer = value.ToDecimalDigits(negative.IsExponentialFormat, negative.Precision);
                        while (displaybuffer.Digits.Length > 0 && displaybuffer.Digits[displaybuffer.Digits.Length - 1] == '0') {
                            displaybuffer.Digits = displaybuffer.Digits.Substring(0, displaybuffer.Digits.Length - 1);
                        }
                        if (zero == null || displaybuffer.Digits != "") {
                            return negative.Fill(displaybuffer.Digits, displaybuffer.Scale, info);
                        }
                    } else {
                        displaybuffer = value.ToDecimalDigits(positive.IsExponentialFormat, positive.Precision);
                        while (displaybuffer.Digits.Length > 0 && displaybuffer.Digits[displaybuffer.Digits.Length - 1] == '0') {
                            displaybuffer.Digits = displaybuffer.Digits.Substring(0, displaybuffer.Digits.Length - 1);
                        }
                        // A negative value that shows only zeros gets no sign.
                        if (displaybuffer.Digits != "") {
                            return info.NegativeSign + positive.Fill(displaybuffer.Digits, displaybuffer.Scale, info);
                        } else if (zero == null) {
                            return positive.Fill(displaybuffer.Digits, displaybuffer.Scale, info);
                        }
                    }
                }
                // Zero values, and values that round to zero when a zero section exists, fill the
                // zero section, or the first section if there is none, with Precision zeros at
                // position 0.
                if (zero == null) {
                    String formatdigits = new String('0', positive.Precision);
                    return positive.Fill(formatdigits, 0, info);
                } else {
                    String formatdigits = new String('0', zero.Precision);
                    return zero.Fill(formatdigits, 0, info);
                }
            }
            throw new FormatException();
        }
        /// <summary>
        /// Number Format Functions
        /// </summary>
        private static String FormatNumberPattern(String number, Int32 decimalposition, Boolean positive, NumberFormatInfo info) {
            // Digits up to decimalposition are grouped with NumberGroupSizes. The decimal
            // separator and the fraction follow only when digits remain after that position.
            if (number.Length == decimalposition) {
                number = SeparateString(number, info.NumberGroupSizes, info.NumberGroupSeparator);
            } else {
                number = SeparateString(number.Substring(0, decimalposition), info.NumberGroupSizes, info.NumberGroupSeparator) + info.NumberDecimalSeparator + number.Substring(decimalposition);
            }
            if (positive) {
                return number;
            }

            // Negative layouts follow NumberNegativePattern 0 to 4; any other value throws.
            switch (info.NumberNegativePattern) {
                case 0: return ("(" + number + ")");
                case 1: return (info.NegativeSign + number);
                case 2: return (info.NegativeSign + " " + number);
                case 3: return (number + info.NegativeSign);
                case 4: return (number + " " + info.NegativeSign);
                default: throw new FormatException();
            }
        }
        /// <summary>
        /// Uses the currency separators, sizes and symbol. CurrencyPositivePattern 0 to 3 and
        /// CurrencyNegativePattern 0 to 15 are laid out; any other value reaches the
        /// FormatException.
        /// </summary>
        private static String FormatCurrencyPattern(String number, Int32 decimalposition, Boolean positive, NumberFormatInfo info) {
            if (number.Length == decimalposition) {
                number = SeparateString(number, info.CurrencyGroupSizes, info.CurrencyGroupSeparator);
            } else {
                number = SeparateString(number.Substring(0, decimalposition), info.CurrencyGroupSizes, info.CurrencyGroupSeparator) + info.CurrencyDecimalSeparator + number.Substring(decimalposition);
            }

            if (positive) {
                Int32 pattern = info.CurrencyPositivePattern;
                switch (pattern) {
                    case 0: return (info.CurrencySymbol + number);
                    case 1: return (number + info.CurrencySymbol);
                    case 2: return (info.CurrencySymbol + " " + number);
                    case 3: return (number + " " + info.CurrencySymbol);
                }
            } else {
                Int32 pattern = info.CurrencyNegativePattern;
                switch (pattern) {
                    case 0: return ("(" + info.CurrencySymbol + number + ")");
                    case 1: return (info.NegativeSign + info.CurrencySymbol + number);
                    case 2: return (info.CurrencySymbol + info.NegativeSign + number);
                    case 3: return (info.CurrencySymbol + number + info.NegativeSign);
                    case 4: return ("(" + number + info.CurrencySymbol + ")");
                    case 5: return (info.NegativeSign + number + info.CurrencySymbol);
                    case 6: return (number + info.NegativeSign + info.CurrencySymbol);
                    case 7: return (number + info.CurrencySymbol + info.NegativeSign);
                    case 8: return (info.NegativeSign + number + " " + info.CurrencySymbol);
                    case 9: return (info.NegativeSign + info.CurrencySymbol + " " + number);
                    case 10: return (number + " " + info.CurrencySymbol + info.NegativeSign);
                    case 11: return (info.CurrencySymbol + " " + number + info.NegativeSign);
                    case 12: return (info.CurrencySymbol + " " + info.NegativeSign + number);
                    case 13: return (number + info.NegativeSign + " " + info.CurrencySymbol);
                    case 14: return ("(" + info.CurrencySymbol + " " + number + ")");
                    case 15: return ("(" + number + " " + info.CurrencySymbol + ")");
                }
            }
            throw new FormatException();
        }
        /// <summary>
        /// Uses the percent separators, sizes and symbol. PercentPositivePattern 0 to 3 and
        /// PercentNegativePattern 0 to 11 are laid out; any other value throws.
        /// </summary>
        private static String FormatPercentPattern(String number, Int32 decimalposition, Boolean positive, NumberFormatInfo info) {
            if (number.Length == decimalposition) {
                number = SeparateString(number, info.PercentGroupSizes, info.PercentGroupSeparator);
            } else {
                number = SeparateString(number.Substring(0, decimalposition), info.PercentGroupSizes, info.PercentGroupSeparator) + info.PercentDecimalSeparator + number.Substring(decimalposition);
            }

            if (positive) {
                Int32 pattern = info.PercentPositivePattern;
                switch (pattern) {
                    case 0: return (number + " " + info.PercentSymbol);
                    case 1: return (number + info.PercentSymbol);
                    case 2: return (info.PercentSymbol + number);
                    case 3: return (info.PercentSymbol + " " + number);
                }
            } else {
                Int32 pattern = info.PercentNegativePattern;
                switch (pattern) {

                    case 0: return (info.NegativeSign + number + " " + info.PercentSymbol);
                    case 1: return (info.NegativeSign + number + info.PercentSymbol);
                    case 2: return (info.NegativeSign + info.PercentSymbol + number);
                    case 3: return (info.PercentSymbol + info.NegativeSign + number);
                    case 4: return (info.PercentSymbol + number + info.NegativeSign);
                    case 5: return (number + info.NegativeSign + info.PercentSymbol);
                    case 6: return (number + info.PercentSymbol + info.NegativeSign);
                    case 7: return (info.NegativeSign + info.PercentSymbol + " " + number);
                    case 8: return (number + " " + info.PercentSymbol + info.NegativeSign);
                    case 9: return (info.PercentSymbol + " " + number + info.NegativeSign);
                    case 10: return (info.PercentSymbol + " " + info.NegativeSign + number);
                    case 11: return (number + info.NegativeSign + " " + info.PercentSymbol);
                }
            }
            throw new FormatException();
        }
        /// <summary>
        /// Cuts groups from the right. Each size is used once and the last one repeats; a size of 0
        /// takes everything left. "1234567" gives "1,234,567" with {3}, "12,34,567" with {3,2} and
        /// "1234,567" with {3,0}.
        /// </summary>
        private static String SeparateString(String target, int[] sizes, String separator) {
            List<String> sections = new List<String>();
            Int32 size = 0;
            Int32 index = target.Length;
            while (index > 0) {
                if (sizes[size] == 0) {
                    sections.Add(target.Substring(0, index));
                    index = 0;
                    size++;
                } else {
                    if (index < sizes[size]) {
                        sections.Add(target.Substring(0, index));
                        index = 0;
                    } else {
                        index -= sizes[size];
                        sections.Add(target.Substring(index, sizes[size]));
                    }
                    if (size < sizes.Length - 1) {
                        size++;
                    }
                }
            }
            // Groups were collected right to left, so they are joined in reverse order.
            StringBuilder result = new StringBuilder();
            result.Append(sections[sections.Count - 1]);
            for (index = sections.Count - 2; index >= 0; index--) {
                result.Append(separator);
                result.Append(sections[index]);
            }
            return result.ToString();
        }
    }
}
