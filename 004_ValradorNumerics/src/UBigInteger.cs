/*
 * Implements an arbitrary-size non-negative integer stored as 32-bit words, least significant
 * first. It provides parsing, formatting, conversions, arithmetic, bitwise operations and
 * number-theory helpers. Public static methods and operators check sizes, allocate result buffers
 * and hand raw word ranges to private Inner routines that add, subtract, multiply, square or
 * divide in place. Each result is wrapped by CreateInstance, which trims high zero words so that
 * _length always ends at the highest non-zero word. Multiplication and squaring choose schoolbook,
 * Karatsuba or a floating-point FFT by operand size through shared static limit fields, and
 * division normalizes the divisor before running a schoolbook or recursive block routine on a
 * working copy. Decimal and hexadecimal text go through NumberFormatter, which receives this
 * type's digits through IFormattableNumber; a last group of methods multiplies with
 * number-theoretic transforms over fixed modulus tables.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Text;

namespace Valrador.Numerics
{
    [CLSCompliant(true), Serializable]
    [System.Diagnostics.DebuggerDisplay("{ToString(\"d\")}")]
    public class UBigInteger : NumberBase, IConvertible, IFormattable, IFormattableNumber, IComparable, IEquatable<UBigInteger>, IComparable<UBigInteger>
    {
        /// <summary>
        /// Lookup table read only by BitCount, which indexes it with one 4-bit group of a word at a
        /// time, so it needs exactly 16 entries.
        /// </summary>
        static int[] BitTable = new[]{0,1,1,2,1,2,2,3,1,2,2,3,2,3,3,4};

        /// <summary>
        /// Words of the value, least significant first. The array can be longer than _length
        /// because CreateInstance keeps the caller's buffer as it is. Several instances can share
        /// one array (the double, decimal and string constructors take another instance's array),
        /// so words at or above _length must be ignored and the array must not be written once it
        /// belongs to an instance.
        /// </summary>
        internal uint[] _values;

        /// <summary>
        /// Count of significant words. It is zero for the value zero, and otherwise _values[_length
        /// - 1] is non-zero. Equals, Compare, the converters and the length shortcuts in Subtract
        /// and DivRem all depend on this trimmed form.
        /// </summary>
        internal int _length;

        //long Multiply limit

        public static int Multiply_SchoolBook_Limit = 27;
        /// <summary>
        /// Word-count thresholds read by InnerMulAdd and InnerSquareAdd. A shorter operand of up to
        /// Multiply_SchoolBook_Limit words uses schoolbook and one of up to
        /// Multiply_Karatsuba_Limit words uses Karatsuba. Above that, the total word count picks
        /// the 16-bit FFT, then the 8-bit FFT, then Karatsuba again. ProductOf also uses the
        /// schoolbook limit to decide what counts as a small factor. These fields are public and
        /// mutable, so a change affects every later multiplication in the process.
        /// </summary>
        public static int Multiply_Karatsuba_Limit = 300;
        public static int Multiply_FFT_16_Limit = 32768;
        public static int Multiply_FFT_8_Limit = 268435456;

        /// <summary>
        /// InnerDivRem uses schoolbook division while the divisor has fewer words than this, and
        /// the recursive block division from this size up.
        /// </summary>
        public static int Divide_SchoolBook_Limit = 27;

        /// <summary>
        /// Shared instances that several operations return directly, such as Multiply with a zero
        /// operand, Pow with exponent zero and ProductOf over an empty sequence.
        /// </summary>
        public static readonly UBigInteger Zero = new UBigInteger(0);
        public static readonly UBigInteger One = new UBigInteger(1);
        public static readonly UBigInteger MinValue = Zero;

        #region Static

        #region Static API

        #region Compare

        /// <summary>
        /// Two null references, or two references to the same object, are equal, and a single null
        /// is unequal to any value. Because both values are trimmed, different word counts already
        /// prove different values.
        /// </summary>
        public static bool Equals(UBigInteger a, UBigInteger b)
        {
            if (object.ReferenceEquals(a, b)) return true;
            else if (object.ReferenceEquals(a, null)) return false;
            else if (object.ReferenceEquals(b, null)) return false;

            if (a._length != b._length) return false;

            // With equal counts, the words are compared from the most significant end, so a
            // difference in the high words is found first.
            int index = a._length - 1;

            while (index >= 0)
            {
                if (a._values[index] != b._values[index]) return false;

                --index;
            }

            return true;
        }

        /// <summary>
        /// A null reference orders below every value. Between trimmed values the longer one is
        /// always larger, and the result is then the difference of the word counts rather than just
        /// -1 or 1. For example, comparing a 3-word value with a 1-word value returns 2, so callers
        /// must test only the sign.
        /// </summary>
        public static int Compare(UBigInteger a, UBigInteger b)
        {
            if (object.ReferenceEquals(a, b)) return 0;
            if (object.ReferenceEquals(a, (UBigInteger)null)) return -1;
            if (object.ReferenceEquals(b, (UBigInteger)null)) return 1;

            if (a._length != b._length) return a._length - b._length;

            // With equal lengths, the first differing word from the top decides, and
            // uint.CompareTo gives its sign.
            for (int i = a._length - 1; i >= 0; i--)
            {
                int v = a._values[i].CompareTo(b._values[i]);
                if (v != 0) return v;
            }

            return 0;
        }

        #endregion

        #region Converter

        public static bool ToBoolean(UBigInteger value)
        {
            return !value.IsZero;
        }

        /// <summary>
        /// A value fits in a uint when it has at most one word; zero has no words and yields 0.
        /// </summary>
        [CLSCompliant(false)]
        public static uint ToUInt32(UBigInteger value)
        {
            int len = value._length;

            if (len > 1)
                throw new OverflowException();

            if (len == 0)
                return 0;
            else
                return value._values[0];
        }

        /// <summary>
        /// Up to two words fit in a ulong, with the high word shifted into the upper half. For
        /// example, words [5, 1] give 4294967301.
        /// </summary>
        [CLSCompliant(false)]
        public static ulong ToUInt64(UBigInteger value)
        {
            int len = value._length;
            
            if (len > 2)
                throw new OverflowException();

            if (len == 0)
                return 0;
            else if (len == 1)
                return value._values[0];
            else
                return (ulong)value._values[1] << 32 | value._values[0];
        }

        /// <summary>
        /// The narrower conversions all go through ToUInt32. A value wider than one word throws
        /// there, and a value that fits in a word but exceeds the target type's maximum throws
        /// here.
        /// </summary>
        public static byte ToByte(UBigInteger value)
        {
            uint v = ToUInt32(value);
            if (v > byte.MaxValue) throw new OverflowException();

            return (byte)v;
        }

        /// <summary>
        /// Routed through ToUInt16, so any value above 65535 throws OverflowException rather than
        /// wrapping.
        /// </summary>
        public static char ToChar(UBigInteger value)
        {
            return (char)ToUInt16(value);
        }

        [CLSCompliant(false)]
        public static ushort ToUInt16(UBigInteger value)
        {
            uint v = ToUInt32(value);
            if (v > ushort.MaxValue) throw new OverflowException();

            return (ushort)v;
        }

        [CLSCompliant(false)]
        public static sbyte ToSByte(UBigInteger value)
        {
            uint v = ToUInt32(value);
            if (v > sbyte.MaxValue) throw new OverflowException();

            return (sbyte)v;
        }

        public static short ToInt16(UBigInteger value)
        {
            uint v = ToUInt32(value);
            if (v > short.MaxValue) throw new OverflowException();

            return (short)v;
        }        

        public static int ToInt32(UBigInteger value)
        {
            uint v = ToUInt32(value);
            if (v > int.MaxValue) throw new OverflowException();

            return (int)v;
        }

        public static long ToInt64(UBigInteger value)
        {
            ulong v = ToUInt64(value);
            if (v > long.MaxValue) throw new OverflowException();

            return (long)v;
        }

        /// <summary>
        /// The floating-point and decimal conversions format the value as a decimal string and
        /// parse it back. They therefore cost a full decimal conversion, and both steps use the
        /// current culture.
        /// </summary>
        public static float ToSingle(UBigInteger value)
        {
            return float.Parse(value.ToString());
        }

        public static double ToDouble(UBigInteger value)
        {
            return double.Parse(value.ToString());
        }

        /// <summary>
        /// decimal.Parse throws OverflowException when the value is beyond the decimal range.
        /// </summary>
        public static decimal ToDecimal(UBigInteger value)
        {
            return decimal.Parse(value.ToString());
        }
      
        #endregion 
       
        #region Parse & Format

        /// <summary>
        /// The Parse overloads default to NumberStyles.Integer. A null provider makes
        /// NumberFormatInfo.GetInstance use the current culture.
        /// </summary>
        public static UBigInteger Parse(string s)
        {
            return Parse(s, System.Globalization.NumberStyles.Integer, null);
        }

        public static UBigInteger Parse(string s, System.IFormatProvider provider)
        {
            return Parse(s, System.Globalization.NumberStyles.Integer, provider);
        }

        public static UBigInteger Parse(string s, System.Globalization.NumberStyles style)
        {
            return Parse(s, style, null);
        }

        /// <summary>
        /// Every failure that TryParse reports becomes a bare ArgumentException here.
        /// </summary>
        public static UBigInteger Parse(string s, System.Globalization.NumberStyles style, System.IFormatProvider provider)
        {
            UBigInteger result;
            if (TryParse(s, style, provider, out result)) return result;
            throw new ArgumentException();
        }

        public static bool TryParse(string s, out UBigInteger result)
        {
            return TryParse(s, System.Globalization.NumberStyles.Integer, null, out result);
        }

        /// <summary>
        /// ParseNumber splits the text into a digit string, a scale and flags. This method then
        /// turns the digits into words, reading groups of eight hexadecimal digits or groups of
        /// nine decimal digits.
        /// </summary>
        public static bool TryParse(string s, System.Globalization.NumberStyles style, System.IFormatProvider provider, out UBigInteger result)
        {
            NumberBuffer parsedNumber = NumberFormatter.ParseNumber(s, style, NumberFormatInfo.GetInstance(provider));
            // A null buffer, a negative sign, or a Digits string longer than Scale each make the
            // parse fail with a null result.
            if (parsedNumber == null) { result = null; return false; }
            if (!parsedNumber.IsNonNegative) { result = null; return false; }
            if (parsedNumber.Digits.Length > parsedNumber.Scale) { result = null; return false; }
            // A Digits string shorter than Scale is padded with trailing zeros. For example,
            // Digits "12" with Scale 4 becomes "1200".
            if (parsedNumber.Digits.Length < parsedNumber.Scale)
                parsedNumber.Digits = parsedNumber.Digits + new string('0', parsedNumber.Scale - parsedNumber.Digits.Length);

            if (parsedNumber.IsHexiadecimal)
            {
                // Left-pad to a multiple of eight hexadecimal digits so that each group fills
                // exactly one word. For example, the 9 digits "123456789" get 7 zeros, giving the
                // groups "00000001" and "23456789", which become the words [0x23456789, 1] after
                // the reversal below.
                int mod = parsedNumber.Digits.Length % 8;
                if (mod > 0)
                    parsedNumber.Digits = new string('0', 8 - mod) + parsedNumber.Digits;

                List<uint> arr = new List<uint>();
                for (int i = 0; i < parsedNumber.Digits.Length; i += 8)
                    arr.Add(uint.Parse(parsedNumber.Digits.Substring(i, 8), System.Globalization.NumberStyles.AllowHexSpecifier));

                // The groups were read most significant first; the words are stored least significant first.
                arr.Reverse();
                result = new UBigInteger(arr.ToArray());
            }
            else
            {
                result = UBigInteger.Zero;

                // Decimal text is read nine digits at a time, because 10^9 is the largest power of
                // ten that fits in a uint. The text is padded on the left to a multiple of nine.
                // For example, "1234567890" becomes "000000001234567890" and is read as 1 * 10^9 +
                // 234567890.
                int mod = parsedNumber.Digits.Length % 9;
                if (mod > 0)
                    parsedNumber.Digits = new string('0', 9 - mod) + parsedNumber.Digits;

                // Each group is folded in as result * 10^9 + group. The uint operands convert
                // implicitly, so every step builds new instances.
                for (int i = 0; i < parsedNumber.Digits.Length; i += 9)
                    result = result * 1000000000u + uint.Parse(parsedNumber.Digits.Substring(i, 9));
            }

            return true;
        }
        #endregion

        #region Addition

        /// <summary>
        /// The result buffer has one spare word for a final carry, and CreateInstance trims it when
        /// it stays zero.
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger Add(UBigInteger a, uint b)
        {
            uint[] v = new uint[checked(a._length + 1)];

            int i = 0;

            ulong x = b;

            // The carry loop runs only while something is left to add. For example, [0xFFFFFFFF] +
            // 1 stores 0 in v[0] with carry 1, then runs past the end of a and stores the carry in
            // v[1], giving [0, 1].
            while (x != 0)
            {
                if (i >= a._length)
                {
                    v[i] = (uint)x;
                    return CreateInstance(v);
                }

                x += a._values[i];

                v[i] = (uint)x;

                x >>= 32;

                ++i;
            }

            // Once the carry is zero, the rest of a is copied unchanged.
            Array.Copy(a._values, i, v, i, a._length - i);

            return CreateInstance(v);
        }

        /// <summary>
        /// The operands are swapped so that a is the longer one.
        /// </summary>
        public static UBigInteger Add(UBigInteger a, UBigInteger b)
        {
            if (b._length > a._length)
            {
                var tmp = a;
                a = b;
                b = tmp;
            }

            // A zero b returns a itself rather than a copy.
            if (b._length == 0) return a;

            uint[] v = new uint[checked(a._length + 1)];
            uint i = 0;
            ulong x = 0;

            // The overlapping words are added in a 64-bit accumulator. Each sum is at most 2^33 -
            // 1, so x >> 32 is always 0 or 1 and serves as the carry.
            for (; i < b._length; ++i)
            {
                x += a._values[i];
                x += b._values[i];

                v[i] = (uint)x;

                x >>= 32;
            }

            // The carry moves into a's remaining words. If it runs past a's top word, it lands in
            // the spare word v[a._length].
            while (x != 0)
            {
                if (i >= a._length)
                {
                    v[i] = (uint)x;
                    return CreateInstance(v);
                }

                x += a._values[i];

                v[i] = (uint)x;

                x >>= 32;

                ++i;
            }

            // Any words the carry did not reach are copied as they are.
            Array.Copy(a._values, i, v, i, a._length - i);

            return CreateInstance(v);
        }

        #endregion

        #region Subtraction
        /// <summary>
        /// Zero minus zero gives zero, and zero minus any other value throws OverflowException.
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger Subtract(UBigInteger a, uint b)
        {
            if (a._length == 0)
            {
                if (b == 0)
                    return UBigInteger.Zero;
                else
                    throw new OverflowException();
            }

            uint[] v = new uint[a._length];

            int i = 1;

            // Adding 2^32 keeps the difference non-negative. Bit 32 of x is then 1 when no borrow
            // occurred and 0 when one did.
            ulong x = 4294967296ul + a._values[0] - b;

            v[0] = (uint)x;

            x >>= 32;

            // The borrow continues while bit 32 is 0, and each step computes 2^32 + word - 1. For
            // example, [0, 1] minus 1 gives 0xFFFFFFFF with a borrow; the next word gives 2^32 + 1
            // - 1, which ends the borrow, and the trimmed result is 0xFFFFFFFF. A borrow that runs
            // past the top word means b was larger than a.
            for (; x == 0; ++i)
            {
                if (i >= a._length)
                    throw new OverflowException("Negative Value");

                x += 4294967296;
                x += a._values[i];
                --x;

                v[i] = (uint)x;

                x >>= 32;
            }

            Array.Copy(a._values, i, v, i, a._length - i);

            return CreateInstance(v);
        }

        /// <summary>
        /// A shorter a is proved smaller than b by the trimmed lengths, so it throws at once.
        /// </summary>
        public static UBigInteger Subtract(UBigInteger a, UBigInteger b)
        {
            if (a._length < b._length)
                throw new OverflowException("Negative Value");

            uint[] v = new uint[a._length];

            int i = 0;

            // x starts at 1, meaning "no borrow". Each step adds 2^32 + a - b and then removes 1,
            // so the net value is 2^32 + a - b without an incoming borrow and one less with one.
            // Bit 32 then carries the no-borrow flag to the next word.
            ulong x = 1;

            for (; i < b._length; ++i)
            {
                x += 4294967296;
                x += a._values[i];
                x -= b._values[i];
                --x;

                v[i] = (uint)x;

                x >>= 32;
            }

            // The borrow moves through a's remaining words as in the single-word overload. It
            // throws if it escapes the top word, which happens when a < b with equal lengths.
            for (; x == 0; ++i)
            {
                if (i >= a._length)
                    throw new OverflowException("Negative Value");

                x += 4294967296;
                x += a._values[i];
                --x;

                v[i] = (uint)x;

                x >>= 32;
            }

            Array.Copy(a._values, i, v, i, a._length - i);

            return CreateInstance(v);
        }

        #endregion

        #region Multiply
        /// <summary>
        /// Each step computes a[i] * b + carry, which is at most (2^32 - 1)^2 + 2^32 - 1 and so
        /// fits in 64 bits. The final carry fills the spare word, and CreateInstance trims the
        /// whole result to nothing when b is zero.
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger Multiply(UBigInteger a, uint b)
        {
            uint[] v = new uint[checked(a._length + 1)];

            int i = 0;

            ulong x = 0;

            while (i < a._length)
            {
                x += (ulong)a._values[i] * b;

                v[i] = (uint)x;

                x >>= 32;

                ++i;
            }

            v[i] = (uint)x;

            return CreateInstance(v);
        }

        /// <summary>
        /// After the swap, a is the longer operand, and a zero b returns the shared Zero.
        /// </summary>
        public static UBigInteger Multiply(UBigInteger a, UBigInteger b)
        {
            if (b._length > a._length)
            {
                var tmp = a;
                a = b;
                b = tmp;
            }

            if (b._length == 0) return Zero;

            // The product of an m-word value and an n-word value fits in m + n words. InnerMulAdd
            // adds into this freshly zeroed buffer and picks the algorithm by size.
            uint[] v = new uint[checked(a._length + b._length)];

            InnerMulAdd(a._values, 0, a._length, b._values, 0, b._length, v, 0);

            return CreateInstance(v);
        }

        /// <summary>
        /// Works like Multiply but ignores the schoolbook and Karatsuba thresholds. It uses the
        /// 16-bit FFT up to Multiply_FFT_16_Limit total words, the 8-bit FFT up to
        /// Multiply_FFT_8_Limit, and Karatsuba beyond that.
        /// </summary>
        public static UBigInteger Multiply_FFT(UBigInteger a, UBigInteger b)
        {
            if (b._length > a._length)
            {
                var tmp = a;
                a = b;
                b = tmp;
            }

            if (b._length == 0) return Zero;

            int i = a._length;
            int k = b._length;

            if (i <= 0 || k <= 0)
                return Zero;

            while (a._values[i - 1] == 0)
                if ((--i) == 0)
                    return Zero;

            while (b._values[k - 1] == 0)
                if ((--k) == 0)
                    return Zero;

            uint[] v = new uint[checked(i + k)];

            int arr_len = checked(i + k);

            // The choice uses the total word count i + k, which is also the length of the product
            // buffer.
            if (arr_len <= Multiply_FFT_16_Limit)
                InnerMulAdd_FFT16(a._values, 0, i, b._values, 0, k, v, 0);
            else if (arr_len <= Multiply_FFT_8_Limit)
                InnerMulAdd_FFT8(a._values, 0, i, b._values, 0, k, v, 0);
            else
                InnerMulAdd_Karatsuba(a._values, 0, i, b._values, 0, k, v, 0);

            return CreateInstance(v);
        }

        #endregion

        #region Divide
        /// <summary>
        /// Divides from the most significant word down, keeping the running remainder in x. For
        /// example, words [5, 1] divided by 3: the top step gives quotient 0 and remainder 1, then
        /// 2^32 + 5 = 4294967301 gives quotient 1431655767 and remainder 0.
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger DivRem(UBigInteger dividend, uint divisor, out uint remainder)
        {
            uint[] q = new uint[dividend._length];

            int index = dividend._length - 1;

            ulong x = 0;

            while (index >= 0)
            {
                // x is below the divisor before this shift, so x * 2^32 + word fits in 64 bits and
                // every quotient digit fits in a uint.
                x <<= 32;

                x += dividend._values[index];

                q[index] = (uint)(x / divisor);

                x %= divisor;

                --index;
            }

            remainder = (uint)x;

            return CreateInstance(q);
        }

        /// <summary>
        /// Long division of two large values. A zero divisor throws DivideByZeroException. A
        /// shorter dividend is its own remainder with quotient Zero, and a one-word divisor uses
        /// the word routine with its remainder wrapped in a new instance.
        /// </summary>
        public static UBigInteger DivRem(UBigInteger dividend, UBigInteger divisor, out UBigInteger remainder)
        {
            if (divisor._length <= 0) throw new DivideByZeroException();
            if (dividend._length < divisor._length) { remainder = dividend; return Zero; }
            if (divisor._length == 1) { uint rem; var quotient = DivRem(dividend, divisor._values[0], out rem); remainder = new UBigInteger(rem); return quotient; }

            uint shift = 0;

            // Normalization: both operands are shifted left until the top bit of the divisor's top
            // word is set. This keeps the one-word quotient estimate in the schoolbook routine at
            // most two above the true digit, which is the usual long-division bound. For example,
            // a top word of 0x00008000 gives shift 16.
            var t = divisor._values[divisor._length - 1];

            while (t < (1u << (8 * sizeof(uint) - 1)))
            {
                t <<= 1;
                ++shift;
            }

            // Shifting both operands by the same number of bits leaves the quotient unchanged and
            // scales only the remainder.
            divisor = LeftShift(divisor, shift);
            dividend = LeftShift(dividend, shift);

            // The shifted dividend may have gained a word, so the quotient length is computed
            // after the shift. r is a working copy that InnerDivRem reduces in place to the scaled
            // remainder.
            uint[] q = new uint[checked(dividend._length - divisor._length + 1)];
            uint[] r = new uint[dividend._length];

            Array.Copy(dividend._values, 0, r, 0, dividend._length);

            InnerDivRem(r, 0, dividend._length, divisor._values, 0, divisor._length, q, 0);

            // Shifting right by the same amount undoes the normalization exactly, because the
            // scaled remainder keeps the low shift bits zero.
            remainder = RightShift(CreateInstance(r), shift);

            return CreateInstance(q);
        }

        /// <summary>
        /// Divide and Mod each run the full DivRem and keep only one of its two results.
        /// </summary>
        public static UBigInteger Divide(UBigInteger dividend, UBigInteger divisor)
        {
            UBigInteger r = null;
            return DivRem(dividend, divisor, out r);
        }

        public static UBigInteger Mod(UBigInteger dividend, UBigInteger divisor)
        {
            UBigInteger r = null;
            DivRem(dividend, divisor, out r);
            return r;
        }
        #endregion

        #region Other 

        /// <summary>
        /// Returns a new array holding only the significant words, least significant first; zero
        /// gives an empty array.
        /// </summary>
        [CLSCompliant(false)]
        public static uint[] ToUInt32Array(UBigInteger value)
        {
            uint[] v = new uint[value._length];

            Array.Copy(value._values, 0, v, 0, value._length);

            return v;
        }

        /// <summary>
        /// Counts the bits of the top word by shifting it out, then adds 32 for each lower word.
        /// For example, words [x, 5] give 32 + 3 = 35, and zero gives 0.
        /// </summary>
        public static long BitLength(UBigInteger value)
        {
            if (value._length == 0) return 0;

            uint n = value._values[value._length - 1];
            int len = 0;

            while (n > 0)
            {
                n >>= 1;
                ++len;
            }        

            return ((long)value._length - 1 << 5) + len;
        }

        /// <summary>
        /// Sums one table entry for each of the eight 4-bit groups of every word. The last group
        /// needs no mask, because a uint shifted right by 28 is already below 16.
        /// </summary>
        public static long BitCount(UBigInteger value)
        {
            long v = 0;

            for (int i = value._length - 1; i >= 0; --i)
            {
                uint x = value._values[i];

                v += BitTable[x & 15];
                v += BitTable[(x >> 4) & 15];
                v += BitTable[(x >> 8) & 15];
                v += BitTable[(x >> 12) & 15];
                v += BitTable[(x >> 16) & 15];
                v += BitTable[(x >> 20) & 15];
                v += BitTable[(x >> 24) & 15];
                v += BitTable[(x >> 28)];
            }

            return v;
        }

        /// <summary>
        /// Shifts by whole words. A positive shift inserts that many zero words at the bottom, and
        /// a negative shift drops low words. For example, shift -1 on [7, 9] gives [9].
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger UInt32Shift(UBigInteger value, int shift)
        {
            if (shift > 0)
            {
                uint[] v = new uint[checked(value._length + shift)];

                Array.Copy(value._values, 0, v, shift, value._length);

                return CreateInstance(v);
            }
            else if (shift < 0)
            {
                // Dropping at least as many words as exist leaves nothing, so the result is Zero.
                if (value._length + shift <= 0)
                    return Zero;

                uint[] v = new uint[value._length + shift];

                Array.Copy(value._values, -shift, v, 0, v.Length);

                return CreateInstance(v);
            }
            return value;
        }

        /// <summary>
        /// Zero, or a shift of zero, returns the input instance itself.
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger LeftShift(UBigInteger value, ulong shift)
        {
            if (value._length <= 0)
                return Zero;

            if (shift == 0)
                return value;

            // The shift is split into whole words (shift >> 5) and remaining bits (shift & 31).
            // For example, shift 36 gives one whole word and 4 bits.
            int bitShift = (int)(shift & 31);
            int u32Idx = checked((int)(shift >> 5));

            // One extra word holds the bits pushed out of the top word, and the u32Idx words at
            // the bottom stay zero.
            uint[] v = new uint[checked(value._length + u32Idx + 1)];

            int i = value._length - 1;
            int j = i + u32Idx + 1;

            ulong m = 0;

            // The loop walks from the top word down. m holds the leftover low 32 bits from the
            // word above, moved up by 32 and ORed with the current word shifted by bitShift. The
            // bits where the two overlap are the low bitShift bits of a shifted word, which are
            // zero, so the OR never mixes data. The high half is written out and the low half
            // carries down.
            while (i >= 0)
            {
                m = (m << 32) | ((ulong)value._values[i] << bitShift);
                v[j] = (uint)(m >> 32);
                m &= 0x00000000ffffffff;

                --i;
                --j;
            }
            // The last leftover lands at index u32Idx, just above the inserted zero words.
            v[j] = (uint)m;

            return CreateInstance(v);
        }

        /// <summary>
        /// Shifting away every whole word gives Zero; this also covers the value zero with any
        /// shift.
        /// </summary>
        [CLSCompliant(false)]
        public static UBigInteger RightShift(UBigInteger value, ulong shift)
        {
            long u32Shift = (long)(shift >> 5);
            if (value._length <= u32Shift)
                return Zero;

            if (shift == 0)
                return value;

            int lhs = (int)u32Shift;
            int bitShift = (int)(shift & 31);

            uint[] v = new uint[value._length - lhs];

            int i = lhs;
            int j = 0;

            // Each output word takes its low bits from the current word shifted right and its high
            // bits from the next word shifted left by 32 - bitShift.
            var x = (ulong)value._values[i] >> bitShift;

            // When bitShift is 0, this left shift becomes 32. A 64-bit shift handles that amount,
            // so whole-word shifts need no special case.
            bitShift = 32 - bitShift;

            while (i < value._length - 1)
            {
                x = x | ((ulong)value._values[i + 1]) << bitShift;
                v[j] = (uint)x;
                x >>= 32;

                ++i;
                ++j;
            }
            // The top output word holds only what is left of the top input word.
            v[j] = (uint)x;

            return CreateInstance(v);
        }

        /// <summary>
        /// A negative amount reverses the direction, and ~shift + 1 is its magnitude. For
        /// long.MinValue the result wraps back to long.MinValue, whose ulong cast is 2^63.
        /// </summary>
        public static UBigInteger LeftShift(UBigInteger value, long shift)
        {
            if (shift >= 0)
                return LeftShift(value, (ulong)shift);
            else
                return RightShift(value, (ulong)(~shift + 1));
        }

        public static UBigInteger RightShift(UBigInteger value, long shift)
        {
            if (shift >= 0)
                return RightShift(value, (ulong)shift);
            else
                return LeftShift(value, (ulong)(~shift + 1));
        }

        /// <summary>
        /// The operands are swapped so that a is the shorter one. Words beyond a's length are
        /// copied from b, since x ^ 0 = x. CreateInstance trims high words that cancel, so a value
        /// xored with itself becomes zero.
        /// </summary>
        public static UBigInteger Xor(UBigInteger a, UBigInteger b)
        {
            if (b._length < a._length)
            {
                var t = a;
                a = b;
                b = t;
            }

            uint[] v = new uint[b._length];

            int i = 0;

            for (; i < a._length; ++i)
                v[i] = a._values[i] ^ b._values[i];

            for (; i < b._length; ++i)
                v[i] = b._values[i];

            return CreateInstance(v);
        }

        /// <summary>
        /// The result needs only the shorter length, because the longer value's extra words meet
        /// implicit zeros.
        /// </summary>
        public static UBigInteger BitwiseAnd(UBigInteger a, UBigInteger b)
        {
            if (b._length < a._length)
            {
                var t = a;
                a = b;
                b = t;
            }

            uint[] v = new uint[a._length];

            for (int i = 0; i < a._length; ++i)
                v[i] = a._values[i] & b._values[i];

            return CreateInstance(v);
        }

        /// <summary>
        /// As in Xor, words beyond the shorter operand are copied from the longer one, since x | 0
        /// = x.
        /// </summary>
        public static UBigInteger BitwiseOr(UBigInteger a, UBigInteger b)
        {
            if (b._length < a._length)
            {
                var t = a;
                a = b;
                b = t;
            }

            uint[] v = new uint[b._length];

            int i = 0;

            for (; i < a._length; ++i)
                v[i] = a._values[i] | b._values[i];

            for (; i < b._length; ++i)
                v[i] = b._values[i];

            return CreateInstance(v);
        }

        /// <summary>
        /// Zero returns the input instance. Otherwise the square of an n-word value fits in 2n
        /// words, and InnerSquareAdd uses its own size dispatch.
        /// </summary>
        public static UBigInteger Square(UBigInteger value)
        {
            if (value._length <= 0) return value;

            uint[] v = new uint[value._length << 1];

            InnerSquareAdd(value._values, 0, value._length, v, 0);

            return CreateInstance(v);
        }

        /// <summary>
        /// A one-word value takes Math.Sqrt of its double and truncates the result. Larger values
        /// take the recursive estimate from FloorSqrtHelper.
        /// </summary>
        public static UBigInteger FloorSqrt(UBigInteger value)
        {
            if (value._length == 0) return Zero;
            else if (value._length == 1) return (UBigInteger)(uint)(Math.Sqrt(value._values[0]));

            var result = FloorSqrtHelper(value);

            // One correction step: if the estimate squared exceeds the value, it is lowered by
            // one.
            if (Square(result) > value)
                result -= (byte)1;

            return result;
        }

        /// <summary>
        /// Takes the root of value &gt;&gt; (2 * shift) recursively, where shift is about a quarter
        /// of the bit length. It then scales that root up by shift bits and applies one Newton
        /// step, (x + value / x) / 2, in scaled form.
        /// </summary>
        private static UBigInteger FloorSqrtHelper(UBigInteger value)
        {
            if (value._length == 0) return Zero;
            if (value._length == 1) return (UBigInteger)(uint)Math.Sqrt(value._values[0]);

            // Example, value 2^64: the bit length is 65, so shift is 16 and the helper recurses on
            // 2^32. There shift is 8, and it recurses on 2^16, whose root is 256. The middle step
            // gives (65536 + 65536) >> 1 = 65536, and the top step gives (2^32 + 2^32) >> 1 =
            // 2^32.
            var shift = (BitLength(value) - 1) >> 2;
            var x = FloorSqrtHelper(RightShift(value, shift << 1));
            // In C#, + binds tighter than >>, so the whole sum is halved.
            return LeftShift(x, shift) + (RightShift(value, shift) / x) >> 1;
        }

        /// <summary>
        /// Exponents 0 to 3 are handled directly, with exponent 0 giving One even for a zero base,
        /// and negative exponents throw ArgumentOutOfRangeException.
        /// </summary>
        public static UBigInteger Pow(UBigInteger value, int exponent)
        {
            if (exponent <= 3)
            {                
                switch (exponent)
                {
                    case 0: return One;
                    case 1: return value;
                    case 2: return Square(value);
                    case 3: return Square(value) * value;
                    default: throw new ArgumentOutOfRangeException();
                }
            }
            else
            {
                // Larger exponents use right-to-left binary powering: multiply the result by the
                // current square when the low bit is set, then halve the exponent and square
                // again. For example, 5 (binary 101) sets result = v, skips v^2, then sets result
                // = v * v^4 = v^5 and returns before another square.
                var result = One;
                var v = value;

                while (true)
                {
                    if ((exponent & 1) == 1)
                        result *= v;

                    exponent >>= 1;

                    if (exponent == 0) return result;

                    v = Square(v);
                }
            }
        }

        /// <summary>
        /// Same algorithm and edge cases as the int overload, for a long exponent.
        /// </summary>
        public static UBigInteger Pow(UBigInteger value, long exponent)
        {
            if (exponent <= 3)
            {
                switch (exponent)
                {
                    case 0: return One;
                    case 1: return value;
                    case 2: return Square(value);
                    case 3: return Square(value) * value;
                    default: throw new ArgumentOutOfRangeException();
                }
            }
            else
            {
                var result = One;
                var v = value;

                while (true)
                {
                    if ((exponent & 1) == 1)
                        result *= v;

                    exponent >>= 1;

                    if (exponent == 0) return result;

                    v = Square(v);
                }
            }
        }

        /// <summary>
        /// Left-to-right binary powering over all 32 bits of every exponent word, from the top word
        /// down. Each bit squares y and reduces it, then multiplies by the base when the bit is
        /// set. Leading zero bits only square y while it is still one, so they leave the result
        /// unchanged. A zero exponent leaves y as One.
        /// </summary>
        public static UBigInteger ModPow(UBigInteger value, UBigInteger exponent, UBigInteger m)
        {
            var y = UBigInteger.One;
            // Reducing the base first keeps every product below m squared. A zero modulus throws
            // DivideByZeroException here.
            value %= m;

            for (int i = exponent._length - 1; i >= 0; --i)
            {
                for (int j = 31; j >= 0; --j)
                {
                    y = Square(y) % m;

                    // The word is cast to int so that bit 31 can be tested with 1 << 31, which is
                    // int.MinValue. The AND is still a plain bit test.
                    if (((int)exponent._values[i] & (1 << j)) != 0)
                        y = (y * value) % m;
                }
            }

            return y;
        }

        /// <summary>
        /// Extended Euclid that tracks only the coefficient of value. At each step q ≡ a_old *
        /// value and q0 ≡ a * value (mod m), so when q reaches one, a_old is the inverse. For
        /// example, value 3 and m 7: 7 = 2 * 3 + 1 gives a_old = (0 + 7 - 2) % 7 = 5, q becomes 1,
        /// and 3 * 5 = 15 ≡ 1.
        /// </summary>
        public static UBigInteger ModInverse(UBigInteger value, UBigInteger m)
        {
            if (m._length == 0) throw new ArgumentOutOfRangeException();
            if (value._length == 0) throw new ArithmeticException();

            var q0 = m;

            UBigInteger q = value < m ? value : Mod(value, m), q_divided, q0_old;
            UBigInteger a = UBigInteger.Zero, a_old = UBigInteger.One;

            // A value that is already one modulo m skips the loop and returns One.
            while (!q.IsUnit)
            {
                q_divided = DivRem(q0, q, out q0_old); // q0 == q_divided * q + q0_old
                // A zero remainder while q is still above one means value and m share a factor,
                // and the method returns Zero. For example, value 2 and m 4 give 4 = 2 * 2 + 0.
                if (q0_old._length == 0) return Zero;

                // Adding m before subtracting keeps the coefficient non-negative, since a and the
                // reduced product are both below m.
                var a_t = (a + m - Mod(a_old * q_divided, m)) % m;

                a = a_old;
                a_old = a_t;

                q0 = q;
                q = q0_old;
            }

            return a_old;
        }

        /// <summary>
        /// Miller-Rabin test with consecutive small bases; a negative certainty throws
        /// ArgumentOutOfRangeException. Even values and one are rejected before any base is tried.
        /// </summary>
        public static bool IsProbablePrime(UBigInteger value, int certainty)
        {
            if (certainty < 0) throw new ArgumentOutOfRangeException();
            if (value.IsEven || value.IsUnit) return false;

            UBigInteger m = value - (byte)1;

            // After this step certainty is the exclusive upper bound on the bases, which run from
            // 2, so a certainty of c tests c bases. The bound is capped at value - 1 so that every
            // base stays below value.
            certainty += 2;
            if ((UBigInteger)certainty > m)
                certainty = (int)m;

            // Writes value - 1 as q * 2^k with q odd. q starts at (value - 1) / 2 with k = 1 and
            // is halved while it is even. For example, 13 gives 12 = 3 * 2^2, so q = 3 and k = 2.
            var q = m >> 1;
            ulong k = 1;

            while (q.IsEven)
            {
                q >>= 1;
                ++k;
            }

            // A single failing base proves the value composite and ends the test.
            uint b = 2;

            while (b < certainty)
            {
                if (!RabinMilerTestHelper(value, b, m, q, k)) return false;

                ++b;
            }

            return true;
        }
        
        /// <summary>
        /// Tests one base. Here m is p - 1, and q and k come from IsProbablePrime.
        /// </summary>
        private static bool RabinMilerTestHelper(UBigInteger p, uint b, UBigInteger m, UBigInteger q, ulong k)
        {
            // A start value of one means the base passes.
            var j = ModPow(b, q, p);

            if (j.IsUnit)
                return true;

            // j is squared up to k times. Reaching p - 1 passes, while reaching one first fails,
            // since a square root of one other than ±1 proves p composite. Running out of
            // squarings also fails.
            while(k >= 1)
            {
                if (j == m)
                    return true;

                if (j.IsUnit)
                    return false;

                j = Mod(Square(j), p);

                --k;
            }

            return false;
        }

        /// <summary>
        /// Euclid's algorithm, with the two values taking turns as the divisor. For example, (12,
        /// 18): 18 mod 12 = 6, then 12 mod 6 = 0, so 6 is returned.
        /// </summary>
        public static UBigInteger GCDOf(UBigInteger n, UBigInteger m)
        {
            // When n is the larger value, it is reduced first, unless m is zero, in which case n
            // itself is the answer.
            if (n > m)
            {
                if (m._length == 0) return n;

                n = Mod(n, m);
            }

            if (n._length == 0) return m;

            // Each remainder becomes the next divisor, and the last non-zero value is the result.
            while(true)
            {
                m = Mod(m, n);
                if (m._length == 0)
                    return n;

                n = Mod(n, m);
                if (n._length == 0)
                    return m;
            }
        }

        /// <summary>
        /// Folds the pairwise GCD over the sequence. An empty sequence gives One, and a single
        /// element is returned as it is.
        /// </summary>
        public static UBigInteger GCDOf(IEnumerable<UBigInteger> values)
        {
            var list = values.GetEnumerator();

            if (!list.MoveNext())
                return One;

            UBigInteger n = list.Current;

            while (list.MoveNext())
            {
                n = GCDOf(n, list.Current);
            }

            return n;
        }

        /// <summary>
        /// Binary min-heap ordered by word count and stored in a list with 1-based positions.
        /// Element k lives at _list[k - 1], and its children are at positions 2k and 2k + 1.
        /// ProductOf uses it to always take the two shortest pending values.
        /// </summary>
        internal class SortedQueue
        {
            List<UBigInteger> _list;

            public SortedQueue()
            {
                _list = new List<UBigInteger>();
            }

            public int Count { get { return _list.Count; } }

            /// <summary>
            /// Appends the item, then sifts it up while it is shorter than its parent at position k
            /// / 2.
            /// </summary>
            public void Enqueue(UBigInteger item)
            {
                _list.Add(item);

                int index = _list.Count;
                int parentIndex = index / 2;

                while(index > 1 && _list[index - 1]._length < _list[parentIndex - 1]._length)
                {
                    var temp = _list[index - 1];
                    _list[index - 1] = _list[parentIndex -1];
                    _list[parentIndex - 1] = temp;

                    index = parentIndex;
                    parentIndex = index / 2;
                }                
            }

            /// <summary>
            /// Takes the root, moves the last item into the root and sifts it down toward the
            /// shorter child. An empty queue throws from the list indexer.
            /// </summary>
            public UBigInteger Dequeue()
            {
                var result = _list[0];
                var Count = _list.Count;

                // The last slot still holds a copy of the moved item. The loop bound childIndex <
                // Count keeps that slot out of the comparisons, and it is removed at the end.
                _list[0] = _list[Count - 1];

                int parentIndex = 1;
                int childIndex = parentIndex * 2;

                while (childIndex < Count)
                {
                    // The shorter of the two children is picked, so the smaller word count rises
                    // toward the root.
                    if (childIndex + 1 < Count && _list[childIndex - 1]._length > _list[childIndex]._length)
                        ++childIndex;

                    if (_list[parentIndex - 1]._length > _list[childIndex - 1]._length)
                    {
                        var temp = _list[parentIndex - 1];
                        _list[parentIndex - 1] = _list[childIndex - 1];
                        _list[childIndex - 1] = temp;
                    }

                    parentIndex = childIndex;
                    childIndex = parentIndex * 2;
                }

                _list.RemoveAt(_list.Count - 1);

                return result;
            }
        }

        /// <summary>
        /// Multiplies a sequence, keeping operand sizes close. Values of at least
        /// Multiply_SchoolBook_Limit words go straight into the heap. Smaller ones are multiplied
        /// into remainder, which is pushed into the heap once it reaches that size and then
        /// restarts at One.
        /// </summary>
        public static UBigInteger ProductOf(IEnumerable<UBigInteger> values)
        {
            var list = new SortedQueue();
            var remainder = One; //to reduce the number of multiplications

            foreach (var i in values)
            {
                if (i._length >= Multiply_SchoolBook_Limit)
                    list.Enqueue(i);
                else
                {
                    remainder = Multiply(remainder, i);
                    if (remainder._length >= Multiply_SchoolBook_Limit)
                    {
                        list.Enqueue(remainder);
                        remainder = One;
                    }
                }
            }

            // A remainder still equal to one contributes nothing and is left out.
            if (remainder != (byte)1)
                list.Enqueue(remainder);

            // An empty sequence gives One.
            if (list.Count == 0)
                return One;

            // The two shortest entries are multiplied and the product is pushed back, until one
            // value is left.
            while (list.Count >= 2)
            {
                list.Enqueue(Multiply(list.Dequeue(), list.Dequeue()));
            }

            return list.Dequeue();
        }

        /// <summary>
        /// XOR of the significant words. Because values are trimmed, equal values always hash
        /// alike, and zero hashes to 0.
        /// </summary>
        public static int GetHashCode(UBigInteger value)
        {
            int hashCode = 0;

            for (int i = 0; i < value._length; ++i)
                hashCode ^= value._values[i].GetHashCode();

            return hashCode;
        }
        
        /// <summary>
        /// Produces bytes least significant first on any platform: four bytes for each lower word,
        /// and only as many bytes as the top word needs. For example, words [0x100, 1] give the
        /// five bytes 00 01 00 00 01. Zero gives a single zero byte. The byte[] constructor reads
        /// this layout back.
        /// </summary>
        public static byte[] GetBytes(UBigInteger value)
        {
            if (value._length == 0) return new byte[1];

            uint last = value._values[value._length - 1];

            // Bytes needed for the top word: 4 when it is above 0xFFFFFF, 3 above 0xFFFF, 2 above
            // 0xFF, else 1.
            int len = last > 16777215 ? 4 : last > 65535 ? 3 : last > 255 ? 2 : 1;

            // On a little-endian host, BitConverter already puts the low byte first, so the first
            // len bytes of the top word are its significant ones.
            if (BitConverter.IsLittleEndian)
            {
                byte[] v = new byte[checked((value._length - 1 << 2) + len)];

                Array.Copy(BitConverter.GetBytes(last), 0, v, value._length - 1 << 2, len);
                for (int i = value._length - 2; i >= 0; --i)
                    BitConverter.GetBytes(value._values[i]).CopyTo(v, i << 2);

                return v;
            }
            else
            {
                // On a big-endian host BitConverter puts the high byte first, so each word's bytes
                // are reversed to give the same output as the other branch.
                byte[] v = new byte[checked((value._length - 1 << 2) + len)];
                byte[] temp = BitConverter.GetBytes(last);

                Array.Reverse(temp);

                Array.Copy(temp, 0, v, value._length - 1 << 2, len);
                for (int i = value._length - 2; i >= 0; --i)
                {
                    temp = BitConverter.GetBytes(value._values[i]);
                    Array.Reverse(temp);

                    temp.CopyTo(v, i << 2);
                }

                return v;
            }
        }
        #endregion

        #region Overloads

        public string ToString(string format)
        {
            return ToString(format, null);
        }

        /// <summary>
        /// On a tie, Min returns a, and Max below also returns a.
        /// </summary>
        public static UBigInteger Min(UBigInteger a, UBigInteger b)
        {
            return Compare(a, b) <= 0 ? a : b;
        }

        /// <summary>
        /// An empty sequence returns null; otherwise the first of the equal smallest elements is
        /// kept.
        /// </summary>
        public static UBigInteger Min(IEnumerable<UBigInteger> values)
        {
            var list = values.GetEnumerator();

            if (!list.MoveNext())
                return null;

            var result = list.Current;

            while (list.MoveNext())
            {
                if (Compare(result, list.Current) > 0)
                    result = list.Current;
            }

            return result;
        }

        public static UBigInteger Max(UBigInteger a, UBigInteger b)
        {
            return Compare(a, b) >= 0 ? a : b;
        }

        public static UBigInteger Max(IEnumerable<UBigInteger> values)
        {
            var list = values.GetEnumerator();

            if (!list.MoveNext())
                return null;

            var result = list.Current;

            while (list.MoveNext())
            {
                if (Compare(result, list.Current) < 0)
                    result = list.Current;
            }

            return result;
        }

        /// <summary>
        /// Wraps the buffer without copying it, so the caller must not change the buffer
        /// afterwards.
        /// </summary>
        private static UBigInteger CreateInstance(uint[] data)
        {
            return CreateInstance(data, data.Length);
        }

        /// <summary>
        /// Lowers length past high zero words, so every value built here is trimmed.
        /// </summary>
        private static UBigInteger CreateInstance(uint[] data, int length)
        {
            while (length > 0 && data[length - 1] == 0) --length;

            var result = new UBigInteger();

            result._length = length;
            result._values = data;

            return result;
        }

        /// <summary>
        /// Copies a slice into a new array before wrapping it, so the source array can be reused.
        /// </summary>
        private static UBigInteger CreateInstance(uint[] data, int index, int length)
        {
            uint[] v = new uint[length];

            Array.Copy(data, index, v, 0, length);

            return CreateInstance(v, length);
        }

        private static void InnerClr(uint[] a, int a_index, int a_length)
        {
            Array.Clear(a, a_index, a_length);
        }

        /// <summary>
        /// Compares two word ranges of possibly different lengths and does not need trimmed input.
        /// Returns -1, 0 or 1.
        /// </summary>
        private static int InnerCmp(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length)
        {
            // When a is shorter, the arguments are swapped and the sign is flipped, so the rest
            // can assume a is at least as long as b.
            if (a_length < b_length)
                return -InnerCmp(b, b_index, b_length, a, a_index, a_length);

            int i = a_length - 1;

            // Any non-zero word of a above b's length makes a larger.
            for (; i >= b_length; --i)
            {
                if (a[i + a_index] > 0) return 1;
            }

            int v = 0;

            // The common words are then compared from the top until one differs.
            while (v == 0 && i >= 0)
            {
                v = a[i + a_index].CompareTo(b[i + b_index]);
                --i;
            }

            return v;
        }

        private static void InnerSet(uint[] a, int a_index, int a_length, uint[] b, int b_index)
        {
            Array.Copy(a, a_index, b, b_index, a_length);
        }

        /// <summary>
        /// Adds a's range into b at b_index in place, carrying in a 64-bit accumulator.
        /// </summary>
        private static void InnerAdd(uint[] a, int a_index, int a_length, uint[] b, int b_index)
        {
            ulong x = 0;

            a_length += a_index;

            while (a_index < a_length)
            {
                x += a[a_index];
                x += b[b_index];

                b[b_index] = (uint)x;

                x >>= 32;

                ++a_index;
                ++b_index;
            }

            // The carry keeps moving into b beyond a's length until it dies out, so the caller
            // must size b so that the carry fits.
            while (x != 0)
            {
                x += b[b_index];

                b[b_index] = (uint)x;

                x >>= 32;

                ++b_index;
            }
        }

        /// <summary>
        /// Subtracts a's range from b at b_index in place. It uses the same scheme as Subtract: x
        /// starts at 1, and bit 32 means no borrow.
        /// </summary>
        private static void InnerSub(uint[] a, int a_index, int a_length, uint[] b, int b_index)
        {
            ulong x = 1;

            a_length += a_index;

            while (a_index < a_length)
            {
                x += 4294967296;
                x += b[b_index];
                x -= a[a_index];
                --x;

                b[b_index] = (uint)x;

                x >>= 32;

                ++a_index;
                ++b_index;
            }

            // A borrow keeps moving up through b, so the value held in b at that offset must be at
            // least a.
            while (x == 0)
            {
                x += 4294967296;
                x += b[b_index];
                --x;

                b[b_index] = (uint)x;

                x >>= 32;

                ++b_index;
            }
        }

        /// <summary>
        /// Subtracts a single word at b_index and carries the borrow upward. The division code uses
        /// it to lower a quotient block by one.
        /// </summary>
        private static void InnerSub(uint a, uint[] b, int b_index)
        {
            ulong x = 4294967296ul + b[b_index] - a;

            b[b_index] = (uint)x;

            x >>= 32;

            ++b_index;

            while (x == 0)
            {
                x += 4294967296;
                x += b[b_index];
                --x;

                b[b_index] = (uint)x;

                x >>= 32;

                ++b_index;
            }
        }

        /// <summary>
        /// Adds a * b into c at c_index. c must hold zeros there for a plain product, or the value
        /// to add to. Zero-length or all-zero operands add nothing.
        /// </summary>
        private static void InnerMulAdd(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            if (a_length <= 0 || b_length <= 0) return;

            // High zero words are skipped, so that the size checks below see the true lengths.
            while (a[a_index + a_length - 1] == 0)
                if ((--a_length) == 0) return;

            while (b[b_index + b_length - 1] == 0)
                if ((--b_length) == 0) return;

            //force a_length >= b_length
            if (a_length < b_length)
            {
                var t = a;
                a = b;
                b = t;

                int temp = a_index;
                a_index = b_index;
                b_index = temp;

                temp = a_length;
                a_length = b_length;
                b_length = temp;
            }

            // The shorter length picks schoolbook or Karatsuba.
            if (b_length <= Multiply_SchoolBook_Limit)
                InnerMulAdd_SchoolBook(a, a_index, a_length, b, b_index, b_length, c, c_index);
            else if (b_length <= Multiply_Karatsuba_Limit)
                InnerMulAdd_Karatsuba(a, a_index, a_length, b, b_index, b_length, c, c_index);
            else
            {
                // Above the Karatsuba limit, the total length picks the 16-bit FFT, the 8-bit FFT,
                // or Karatsuba for the largest inputs.
                int arr_len = checked(a_length + b_length);

                if (arr_len <= Multiply_FFT_16_Limit)
                    InnerMulAdd_FFT16(a, a_index, a_length, b, b_index, b_length, c, c_index);
                else if (arr_len <= Multiply_FFT_8_Limit)
                    InnerMulAdd_FFT8(a, a_index, a_length, b, b_index, b_length, c, c_index);
                else
                    InnerMulAdd_Karatsuba(a, a_index, a_length, b, b_index, b_length, c, c_index);
            }
        }

        /// <summary>
        /// For each word of b, multiplies it across all of a and adds the products into c, starting
        /// at the matching offset.
        /// </summary>
        private static void InnerMulAdd_SchoolBook(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            int index = 0;

            a_length += a_index;

            while (index < b_length)
            {
                int a1 = b_index + index;
                int a2 = c_index + index;

                int a0_index = a_index;
                
                ulong r = 0;

                while (a0_index < a_length)
                {
                    // r holds c's word plus the product plus the carry. That is at most 3 * (2^32
                    // - 1) + (2^32 - 1)^2 = 2^64 - 1, so it cannot overflow.
                    r += c[a2];
                    r += (ulong)b[a1] * a[a0_index];

                    c[a2] = (uint)r;

                    r >>= 32;

                    ++a0_index;
                    ++a2;
                }

                // The leftover carry moves into higher words of c.
                while (r != 0)
                {
                    r += c[a2];

                    c[a2] = (uint)r;

                    r >>= 32;

                    ++a2;
                }

                ++index;
            }
        }

        /// <summary>
        /// Karatsuba with B = 2^32: for a = a_lo + a_hi * B^n and b = b_lo + b_hi * B^n, a * b = l
        /// + ((a_lo + a_hi)(b_lo + b_hi) - l - h) * B^n + h * B^2n. Here l = a_lo * b_lo and h =
        /// a_hi * b_hi. The callers pass a at least as long as b.
        /// </summary>
        private static void InnerMulAdd_Karatsuba(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            // When a is more than one word longer than b, a is split into a b-sized low piece and
            // the rest instead. Each piece is multiplied by b and added at its own offset.
            if (a_length - 1 > b_length)
            {
                InnerMulAdd(a, a_index, b_length, b, b_index, b_length, c, c_index);
                InnerMulAdd(a, a_index + b_length, a_length - b_length, b, b_index, b_length, c, c_index + b_length);

                return;
            }

            // n is the length of the low half of a, m (n or n + 1) is the length of the high half
            // of a, and x is the length of the high part of b.
            int n = a_length >> 1;
            int m = a_length - n;
            int x = b_length - n;

            // l and h are fresh zeroed buffers, since InnerMulAdd adds into its target.
            uint[] l = new uint[n + n];
            uint[] h = new uint[m + x];

            InnerMulAdd(a, a_index, n, b, b_index, n, l, 0);
            InnerMulAdd(a, a_index + n, m, b, b_index + n, x, h, 0);

            // l and h are added at their final positions first.
            InnerAdd(l, 0, n + n, c, c_index);
            InnerAdd(h, 0, m + x, c, c_index + n + n);

            // Both are then subtracted at offset n, which prepares the middle term before the
            // product of the sums is added.
            InnerSub(l, 0, n + n, c, c_index + n);
            InnerSub(h, 0, m + x, c, c_index + n);

            // l is reused for a_lo + a_hi, which needs m + 1 words. Its high half is copied in,
            // the low half is added, and l[m] is cleared to take the carry.
            l[m] = 0;

            InnerSet(a, a_index + n, m, l, 0);
            InnerAdd(a, a_index, n, l, 0);

            // h is reused for b_lo + b_hi in the same way. Because b has at least a_length - 1
            // words here, x and n are each m or m - 1, so clearing h at x, n and m zeroes every
            // slot from x to m that the copy does not write.
            h[x] = 0;
            h[n] = 0;
            h[m] = 0;

            InnerSet(b, b_index + n, x, h, 0);
            InnerAdd(b, b_index, n, h, 0);

            // The product of the two (m + 1)-word sums is added at offset n, which completes the
            // formula.
            InnerMulAdd(l, 0, m + 1, h, 0, m + 1, c, c_index + n);
        }

        /// <summary>
        /// Multiplies with a floating-point real FFT on 16-bit digits. Each word becomes two
        /// doubles; both inputs are transformed, multiplied pointwise and transformed back, and
        /// each rounded coefficient is carried into c.
        /// </summary>
        private static void InnerMulAdd_FFT16(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            int arr_len = a_length + b_length;
            int power = 1;
            while (arr_len > (1 << power)) ++power;
            // The transform length is twice the smallest power of two (at least 2) that covers
            // a_length + b_length. That holds every 16-bit digit of the product, so the cyclic
            // convolution does not wrap. For example, 5 total words give power 3 and 16 doubles
            // for a 10-digit product.
            arr_len = 2 << power;

            double[] real1 = new double[arr_len];
            double[] product = new double[arr_len];
            double[] real2 = new double[arr_len];

            int me = a_index;
            int index = 0;

            // Each word is split into its low 16 bits, then its high 16 bits, so the digits run
            // least significant first.
            while (me < a_index + a_length)
            {
                real1[index++] = a[me] & ushort.MaxValue;
                real1[index++] = a[me] >> 16;
                ++me;
            }

            me = b_index;
            index = 0;

            while (me < b_index + b_length)
            {
                real2[index++] = b[me] & ushort.MaxValue;
                real2[index++] = b[me] >> 16;
                ++me;
            }

            // Both inputs are put into bit-reversed order first, as the in-place transform
            // requires.
            FFT_Scramble(real1, real2);

            FFT_RFFT(real1);
            FFT_RFFT(real2);

            // The pointwise step reads each transform with the real part of frequency k at index k
            // and its imaginary part at arr_len - k. Index 0 and index arr_len / 2 are real only.
            product[0] = real1[0] * real2[0];
            me = 1;

            int i = arr_len - me;

            // Each pair (me, i) is multiplied as two complex numbers: real1[me] * real2[me] -
            // real1[i] * real2[i] for the real part, and the cross terms for the imaginary part.
            while (me < arr_len >> 1)
            {
                product[me] = real1[me] * real2[me] - real1[i] * real2[i];
                product[i] = real1[me] * real2[i] + real1[i] * real2[me];

                ++me;
                --i;
            }

            // The middle index arr_len / 2 is real only and is multiplied alone.
            product[me] = real1[me] * real2[me];

            // The inverse transform output is scrambled back, so product then holds the convolution
            // in natural order, one value per 16-bit position.
            FFT_IRFFT(product);

            FFT_Scramble(product);

            // Each coefficient is rounded to the nearest integer and added, with the carry and the
            // word already in c, into the word's 16-bit halves. rpos carries the excess upward,
            // and since c's whole word enters first, its upper half moves on with the carry.
            ulong rpos = 0;
            me = 0;
            index = 0;

            while (me < a_length + b_length)
            {
                rpos += c[c_index + me];

                rpos += (ulong)Math.Round(product[index++]);
                c[c_index + me] = (uint)rpos & ushort.MaxValue;
                rpos >>= 16;

                rpos += (ulong)Math.Round(product[index++]);
                c[c_index + me] |= ((uint)rpos & ushort.MaxValue) << 16;
                rpos >>= 16;

                ++me;
            }
        }

        /// <summary>
        /// Same scheme with 8-bit digits. Each word contributes four doubles, least significant
        /// byte first, so the length is four times the power of two. Smaller digits keep every
        /// convolution sum smaller, so rounding to the nearest integer stays exact for longer
        /// operands than in the 16-bit version.
        /// </summary>
        private static void InnerMulAdd_FFT8(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            int arr_len = a_length + b_length;
            int power = 1;
            while (arr_len > (1 << power)) ++power;
            arr_len = 4 << power;

            double[] real1 = new double[arr_len];
            double[] product = new double[arr_len];
            double[] real2 = new double[arr_len];

            int me = 0;

            // Array copying widens each byte to a double. On a big-endian host the bytes are
            // reversed first, so the least significant byte still comes first.
            if (BitConverter.IsLittleEndian)
            {
                while (me < a_length)
                {
                    BitConverter.GetBytes(a[me + a_index]).CopyTo(real1, me << 2);
                    ++me;
                }

                me = 0;

                while (me < b_length)
                {
                    BitConverter.GetBytes(b[me + b_index]).CopyTo(real2, me << 2);
                    ++me;
                }
            }
            else
            {
                while (me < a_length)
                {
                    var bytes = BitConverter.GetBytes(a[me + a_index]);
                    Array.Reverse(bytes);
                    bytes.CopyTo(real1, me << 2);
                    ++me;
                }

                me = 0;

                while (me < b_length)
                {
                    var bytes = BitConverter.GetBytes(b[me + b_index]);
                    Array.Reverse(bytes);
                    bytes.CopyTo(real2, me << 2);
                    ++me;
                }
            }

            FFT_Scramble(real1, real2);

            FFT_RFFT(real1);
            FFT_RFFT(real2);

            // Same pointwise complex multiply over the real and mirrored imaginary layout as in
            // the 16-bit version.
            product[0] = real1[0] * real2[0];
            me = 1;

            int i = arr_len - me;

            while (me < arr_len >> 1)
            {
                product[me] = real1[me] * real2[me] - real1[i] * real2[i];
                product[i] = real1[me] * real2[i] + real1[i] * real2[me];

                ++me;
                --i;
            }

            product[me] = real1[me] * real2[me];

            FFT_IRFFT(product);

            FFT_Scramble(product);

            // Each word is rebuilt from four rounded byte coefficients, with the excess carried
            // upward through rpos.
            ulong rpos = 0;
            me = 0;
            i = 0;

            while (me < a_length + b_length)
            {
                rpos += c[me + c_index];

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] = (uint)rpos & byte.MaxValue;
                rpos >>= 8;

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] |= ((uint)rpos & byte.MaxValue) << 8;
                rpos >>= 8;

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] |= ((uint)rpos & byte.MaxValue) << 16;
                rpos >>= 8;

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] |= ((uint)rpos & byte.MaxValue) << 24;
                rpos >>= 8;
            
                ++me;
            }
        }

        /// <summary>
        /// Adds the square of a's range into c, using the same size dispatch as InnerMulAdd with
        /// the one length.
        /// </summary>
        private static void InnerSquareAdd(uint[] a, int a_index, int a_length, uint[] c, int c_index)
        {
            if (a_length <= 0) return;

            while (a[a_index + a_length - 1] == 0)            
                if ((--a_length) == 0) return;            

            // Small inputs run the schoolbook routine with a as both operands.
            if (a_length <= Multiply_SchoolBook_Limit)
                InnerMulAdd_SchoolBook(a, a_index, a_length, a, a_index, a_length, c, c_index);
            else if (a_length <= Multiply_Karatsuba_Limit)
                InnerSquareAdd_Karatsuba(a, a_index, a_length, c, c_index);
            else
            {
                int arr_len = checked(a_length + a_length);

                if (arr_len <= Multiply_FFT_16_Limit)
                    InnerSquareAdd_FFT16(a, a_index, a_length, c, c_index);
                else if (arr_len <= Multiply_FFT_8_Limit)
                    InnerSquareAdd_FFT8(a, a_index, a_length, c, c_index);
                else
                    InnerSquareAdd_Karatsuba(a, a_index, a_length, c, c_index);
            }
        }

        /// <summary>
        /// Squares through a^2 = lo^2 + 2 * lo * hi * B^n + hi^2 * B^2n, with B = 2^32.
        /// </summary>
        private static void InnerSquareAdd_Karatsuba(uint[] a, int a_index, int a_length, uint[] c, int c_index)
        {
            int n = a_length >> 1;
            int m = a_length - n;

            // The two squares go directly into c at offsets 0 and 2n, which do not overlap in
            // value.
            InnerSquareAdd(a, a_index, n, c, c_index);
            InnerSquareAdd(a, a_index + n, m, c, c_index + n + n);

            uint[] h = new uint[n + m];

            // The cross product is computed once into h and added twice at offset n, giving the
            // factor of two.
            InnerMulAdd(a, a_index, n, a, a_index + n, m, h, 0);
            InnerAdd(h, 0, n + m, c, c_index + n);
            InnerAdd(h, 0, n + m, c, c_index + n);
        }

        /// <summary>
        /// Squares with one transform. The square of a complex value re + i * im is re^2 - im^2 + i
        /// * 2 * re * im, written into the same real and mirrored imaginary layout as the product
        /// routines.
        /// </summary>
        private static void InnerSquareAdd_FFT16(uint[] a, int a_index, int a_length, uint[] c, int c_index)
        {
            int arr_len = a_length + a_length;
            int power = 1;
            while (arr_len > (1 << power)) ++power;
            arr_len = 2 << power;

            double[] real = new double[arr_len];
            double[] product = new double[arr_len];

            int me = a_index;
            int index = 0;

            while (me < a_index + a_length)
            {
                real[index++] = a[me] & ushort.MaxValue;
                real[index++] = a[me] >> 16;
                ++me;
            }

            FFT_Scramble(real);
            FFT_RFFT(real);

            product[0] = real[0] * real[0];
            me = 1;

            int i = arr_len - me;

            while (me < arr_len >> 1)
            {
                product[me] = real[me] * real[me] - real[i] * real[i];
                product[i] = 2.0 * real[me] * real[i];

                ++me;
                --i;
            }

            product[me] = real[me] * real[me];

            FFT_IRFFT(product);

            FFT_Scramble(product);

            ulong rpos = 0;
            me = 0;
            index = 0;

            // Recombination is the same as in InnerMulAdd_FFT16, over 2 * a_length words.
            while (me < a_length * 2)
            {
                rpos += c[c_index + me];

                rpos += (ulong)Math.Round(product[index++]);
                c[c_index + me] = (uint)(rpos & ushort.MaxValue);
                rpos >>= 16;

                rpos += (ulong)Math.Round(product[index++]);
                c[c_index + me] |= (uint)(((rpos & ushort.MaxValue) << 16));
                rpos >>= 16;

                ++me;
            }
        }

        /// <summary>
        /// The 8-bit-digit version of the FFT square, with input and output laid out as in
        /// InnerMulAdd_FFT8.
        /// </summary>
        private static void InnerSquareAdd_FFT8(uint[] a, int a_index, int a_length, uint[] c, int c_index)
        {
            int arr_len = a_length + a_length;
            int power = 1;
            while (arr_len > (1 << power)) ++power;
            arr_len = 4 << power;

            double[] real = new double[arr_len];
            double[] product = new double[arr_len];

            int me;

            if (BitConverter.IsLittleEndian)
            {
                me = 0;

                while (me < a_length)
                {
                    BitConverter.GetBytes(a[me + a_index]).CopyTo(real, me << 2);
                    ++me;
                }
            }
            else
            {
                me = 0;

                while (me < a_length)
                {
                    var z = BitConverter.GetBytes(a[me + a_index]);
                    Array.Reverse(z);
                    z.CopyTo(real, me << 2);
                    ++me;
                }
            }

            FFT_Scramble(real);
            FFT_RFFT(real);

            product[0] = real[0] * real[0];

            me = 1;

            int i = arr_len - me;

            while (me < arr_len >> 1)
            {
                product[me] = real[me] * real[me] - real[i] * real[i];
                product[i] = 2.0 * real[me] * real[i];

                ++me;
                --i;
            }

            product[me] = real[me] * real[me];

            FFT_IRFFT(product);

            FFT_Scramble(product);

            ulong rpos = 0;
            me = 0;
            i = 0;

            while (me < a_length * 2)
            {
                rpos += c[me + c_index];

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] = (uint)rpos & byte.MaxValue;
                rpos >>= 8;

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] |= ((uint)rpos & byte.MaxValue) << 8;
                rpos >>= 8;

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] |= ((uint)rpos & byte.MaxValue) << 16;
                rpos >>= 8;

                rpos += (ulong)Math.Round(product[i++]);
                c[me + c_index] |= ((uint)rpos & byte.MaxValue) << 24;
                rpos >>= 8;

                ++me;
            }
        }

        /// <summary>
        /// Divides a's range in place by b, writing quotient words into c from c_index and leaving
        /// the remainder in a. b's top word must have its high bit set, as DivRem arranges. Nothing
        /// happens when a is shorter than b.
        /// </summary>
        private static void InnerDivRem(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            if (a_length < b_length) return;

            // The recursive routine calls back into this method for its sub-divisions, so the
            // recursion ends in schoolbook division once the divisor is short enough.
            if (b_length < Divide_SchoolBook_Limit)
                InnerDivRem_SchoolBook(a, a_index, a_length, b, b_index, b_length, c, c_index);
            else
                InnerDivRem_Karatsuba(a, a_index, a_length, b, b_index, b_length, c, c_index);
        }

        /// <summary>
        /// Schoolbook division from the top. The window is b_length words of a starting at index,
        /// and prev is the word just above it.
        /// </summary>
        private static void InnerDivRem_SchoolBook(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            int index = a_length - b_length + a_index;
            int q_index = a_length - b_length + c_index;
            uint prev = 0;
            
            while(true)
            {
                // The quotient digit is estimated from prev and the window's top word, divided by
                // b's top word.
                ulong p = (((ulong)prev << 32) + a[index + b_length - 1]) / b[b_length - 1 + b_index];
                
                // The estimate is capped at 2^32 - 1, because one quotient word cannot hold more.
                if (p > uint.MaxValue) p = uint.MaxValue;

                // p * b is subtracted from the window word by word.
                ulong src = 0;

                for(int i = 0; i < b_length; ++i)
                {
                    // src carries both the product carry and the borrow. After the subtraction,
                    // bit 32 of r is 1 when no borrow occurred, so the next src is the product's
                    // high part plus 1 minus that bit.
                    src += b[i + b_index] * p;

                    ulong r = a[i + index] + 4294967296ul - (src & uint.MaxValue);

                    a[i + index] = (uint)r;

                    src = 1 + (src >> 32) - (r >> 32);
                }

                // When the amount carried out of the window exceeds prev, the window went negative
                // and the estimate was too large. Each add-back adds b into the window, uses its
                // final carry to cancel part of src, and lowers the digit by one.
                while (prev < src)
                {
                    ulong r = 0;

                    for (int i = 0; i < b_length; ++i)
                    {
                        r += a[i + index];
                        r += b[i + b_index];

                        a[i + index] = (uint)r;

                        r >>= 32;
                    }

                    src -= r;

                    --p;
                }

                // The corrected digit is stored at the matching quotient position.
                c[q_index] = (uint)p;

                --index;
                --q_index;

                // The window moves down one word. The word just above the new window, which is the
                // top of the previous partial remainder, is moved into prev and cleared in a.
                if (index < a_index) return;

                prev = a[b_length + index];
                a[b_length + index] = 0;
            }
        }

        /// <summary>
        /// Recursive block division for long divisors. The divisor is split into a high part of i
        /// words and a low part, and quotient blocks of i words are produced from the top down. For
        /// each block, the current part of a is divided by the high part through InnerDivRem. The
        /// estimate is then multiplied by the low part into v and corrected before v is subtracted.
        /// </summary>
        private static void InnerDivRem_Karatsuba(uint[] a, int a_index, int a_length, uint[] b, int b_index, int b_length, uint[] c, int c_index)
        {
            // Even divisor length: the high and low parts each have i = b_length / 2 words.
            if ((b_length & 1) == 0)
            {
                int i = b_length >> 1;
                uint[] v = new uint[2 * i + 1];

                // The first block takes whatever lies above a whole number of i-word blocks, so
                // that every later step divides exactly 2i words. For example, a_length 10 and i 3
                // give index = (10 / 3 - 2) * 3 = 3 and a top block of h_length = 10 - 3 - 3 = 4
                // words.
                int index = (a_length / i - 2) * i;
                int h_length = a_length - index - i;

                // The words of a above index + i are divided by the divisor's high part. This
                // writes a quotient estimate from index upward and leaves that part of a reduced
                // by estimate * high part.
                InnerDivRem(a, index + i + a_index, h_length, b, i + b_index, i, c, index + c_index);
                // v receives estimate * low part, the share of estimate * b that the recursive
                // division has not yet subtracted.
                InnerMulAdd(c, index + c_index, h_length - i + 1, b, b_index, i, v, 0);

                // While the words of a at index are below v, the estimate is too large. The
                // quotient block is lowered by one and the whole divisor is added back into a at
                // index.
                while (InnerCmp(a, index + a_index, 2 * i, v, 0, h_length + 1) < 0)
                {                    
                    InnerSub(1, c, index + c_index);
                    InnerAdd(b, b_index, i * 2, a, index + a_index);
                }

                // Subtracting v leaves the true partial remainder for this block in a.
                InnerSub(v, 0, h_length + 1, a, index + a_index);
                index -= i;

                // Each later block brings down i more words and divides the 2i words above the new
                // index.
                while (index >= 0)
                {
                    InnerClr(v, 0, i * 2 + 1);

                    // The recursive call writes i + 1 quotient words from index, which reaches
                    // c[index + i] in the block already finished above. That word is saved here
                    // and put back after the correction.
                    var c_i = c[index + i + c_index];

                    InnerDivRem(a, index + i + a_index, i * 2, b, i + b_index, i, c, index + c_index);
                    InnerMulAdd(c, index + c_index, i + 1, b, b_index, i, v, 0);

                    while (InnerCmp(a, index + a_index, 2 * i + 1, v, 0, 2 * i + 1) < 0)
                    {                        
                        InnerSub(1, c, index + c_index);
                        InnerAdd(b, b_index, i * 2, a, index + a_index);
                    }

                    InnerSub(v, 0, 2 * i + 1, a, index + a_index);

                    c[index + i + c_index] = c_i;
                    index -= i;
                }
            }
            else
            {
                // Odd divisor length: the high part has i = (b_length + 1) / 2 words starting at
                // b_index + i - 1, and the low part has the i - 1 words below it.
                int i = (b_length + 1) >> 1;
                uint[] v = new uint[2 * i + 1];

                // The same block layout with a shift of one word. Products go into v from offset
                // 1, and the comparison and the subtraction read v from offset 1 too.
                int index = ((a_length + 1) / i - 2) * i;
                int h_length = a_length - index - i + 1;

                InnerDivRem(a, index + i - 1 + a_index, h_length, b, i - 1 + b_index, i, c, index + c_index);
                InnerMulAdd(c, index + c_index, h_length - i + 1, b, b_index, i - 1, v, 1);

                while (InnerCmp(a, index + a_index, 2 * i - 1, v, 1, h_length) < 0)
                {
                    InnerSub(1, c, index + c_index);
                    InnerAdd(b, b_index, i * 2 - 1, a, index + a_index);
                }

                InnerSub(v, 1, h_length, a, index + a_index);
                index -= i;

                while (index >= 0)
                {
                    InnerClr(v, 0, i * 2 + 1);

                    var c_i = c[index + i + c_index];

                    InnerDivRem(a, index + i - 1 + a_index, i * 2, b, i - 1 + b_index, i, c, index + c_index);
                    InnerMulAdd(c, index + c_index, i + 1, b, b_index, i - 1, v, 1);

                    while (InnerCmp(a, index + a_index, 2 * i, v, 1, 2 * i) < 0)
                    {
                        InnerSub(1, c, index + c_index);
                        InnerAdd(b, b_index, i * 2 - 1, a, index + a_index);
                    }

                    InnerSub(v, 1, 2 * i, a, index + a_index);

                    c[index + i + c_index] = c_i;
                    index -= i;
                }

            }
        }

        /// <summary>
        /// Bit-reversal permutation in place for a power-of-two length. For example, with length 8,
        /// 1 swaps with 4 and 3 with 6, while 2 and 5 stay in place.
        /// </summary>
        private static void FFT_Scramble(double[] a)
        {
            int me = 1, i = 0;

            while(me < a.Length - 1)
            {
                int n = a.Length;
                // Advances i to the bit-reversed form of me by adding one in reversed order: set
                // bits are cleared from the top down until a clear bit is found and set.
                while(n > i)
                {
                    n >>= 1;
                    i ^= n;
                }

                // Each pair is swapped only from its lower index, so it is not swapped back.
                if (me < i)
                {
                    double t = a[me];
                    a[me] = a[i];
                    a[i] = t;
                }

                ++me;
            }
        }

        /// <summary>
        /// Applies the same permutation to two arrays of equal length in one pass.
        /// </summary>
        private static void FFT_Scramble(double[] a, double[] b)
        {
            int me = 1, i = 0;

            while (me < a.Length - 1)
            {
                int n = a.Length;
                while (n > i)
                {
                    n >>= 1;
                    i ^= n;
                }

                if (me < i)
                {
                    double t = a[me];
                    a[me] = a[i];
                    a[i] = t;

                    t = b[me];
                    b[me] = b[i];
                    b[i] = t;
                }

                ++me;
            }
        }

        /// <summary>
        /// In-place real-input FFT over bit-reversed data, with one stage for each doubling of the
        /// span me. The output is read by the multiply routines as real parts at the low indices
        /// and imaginary parts mirrored at the high indices.
        /// </summary>
        private static void FFT_RFFT(double[] a)
        {
            int me, i, j, k, n;
            double z2;
            // The angle step m is halved at the start of every stage, so the rotation angles m * j
            // match the current span.
            double m = -6.283185307179586;

            for (me = 2, n = 1; me <= a.Length; me <<= 1)
            {
                i = n >> 1;
                m *= 0.5;

                // The first element pair of each block, at k and k + n, needs no rotation and is
                // combined by sum and difference.
                for (k = 0; k < a.Length; k += me)
                {
                    z2 = a[k + n];
                    a[k + n] = a[k] - z2;
                    a[k] += z2;
                }

                // The remaining positions j of each block are rotated by cos(m * j) and sin(m *
                // j). The mirrored positions k + n - j and k + me - j are updated together.
                for (j = 1; j < i; ++j)
                {
                    double r = Math.Cos(m * j);
                    double z = Math.Sin(m * j);

                    for (k = 0; k < a.Length; k += me)
                    {
                        z2 = r * a[k + n + j] + z * a[k + me - j];
                        double z3 = r * a[k + me - j] - z * a[k + n + j];

                        a[k + n + j] = z3 - a[k + n - j];
                        a[k + me - j] = z3 + a[k + n - j];

                        a[k + n - j] = a[k + j] - z2;
                        a[k + j] += z2;
                    }
                }

                n = me;
            }
        }

        /// <summary>
        /// Inverse of FFT_RFFT: the stages run from the largest span down and undo the rotations
        /// with the angles r * j, with r doubled after each stage. The callers then restore natural
        /// order with FFT_Scramble.
        /// </summary>
        private static void FFT_IRFFT(double[] a)
        {
            int me, i, j, k, n;
            double r, z, z2;
            double e = 2.0 / a.Length;

            // These two halvings, together with the final multiply by 2 / length, scale the output
            // for the inverse transform.
            a[0] *= 0.5;
            a[a.Length / 2] *= 0.5;

            r = Math.PI * e;

            for (n = a.Length, me = a.Length >> 1; me >= 1; n = me, me >>= 1)
            {
                i = me >> 1;

                for (k = 0; k < a.Length; k += n)
                {
                    z2 = a[k] - a[k + me];
                    a[k] += a[k + me];
                    a[k + me] = z2;
                }

                for (j = 1; j < i; ++j)
                {
                    z = Math.Cos(r * j);
                    z2 = Math.Sin(r * j);

                    for (k = 0; k < a.Length; k += n)
                    {
                        double i1 = a[k + j] - a[k + me - j];
                        double i2 = a[k + n - j] + a[k + me + j];

                        a[k + j] = a[k + j] + a[k + me - j];
                        a[k + me - j] = a[k + n - j] - a[k + me + j];
                        a[k + me + j] = z * i1 + z2 * i2;
                        a[k + n - j] = z * i2 - z2 * i1;
                    }
                }

                r *= 2;
            }

            // The final scale is applied to every element.
            for (k = 0; k < a.Length; ++k)
                a[k] = a[k] * e;
        }

        #endregion

        #region Operator
        /// <summary>
        /// Explicit narrowing conversions go through the To methods and throw OverflowException
        /// when the value does not fit the target.
        /// </summary>
        public static explicit operator byte(UBigInteger value)
        {
            return ToByte(value);
        }

        public static explicit operator char(UBigInteger value)
        {
            return ToChar(value);
        }

        [CLSCompliant(false)]
        public static explicit operator ushort(UBigInteger value)
        {
            return ToUInt16(value);
        }

        [CLSCompliant(false)]
        public static explicit operator uint(UBigInteger value)
        {
            return ToUInt32(value);
        }

        [CLSCompliant(false)]
        public static explicit operator ulong(UBigInteger value)
        {
            return ToUInt64(value);
        }

        [CLSCompliant(false)]
        public static explicit operator sbyte(UBigInteger value)
        {
            return ToSByte(value);
        }

        public static explicit operator short(UBigInteger value)
        {
            return ToInt16(value);
        }

        public static explicit operator int(UBigInteger value)
        {
            return ToInt32(value);
        }

        public static explicit operator long(UBigInteger value)
        {
            return ToInt64(value);
        }

        /// <summary>
        /// The float, double and decimal conversions go through the decimal text of the value.
        /// </summary>
        public static explicit operator float(UBigInteger value)
        {
            return ToSingle(value);
        }

        public static explicit operator double(UBigInteger value)
        {
            return ToDouble(value);
        }

        public static explicit operator decimal(UBigInteger value)
        {
            return ToDecimal(value);
        }

        /// <summary>
        /// The conversions from unsigned types and char are implicit, because every such value is
        /// non-negative and fits.
        /// </summary>
        public static implicit operator UBigInteger(byte value)
        {
            return new UBigInteger(value);
        }

        public static implicit operator UBigInteger(char value)
        {
            return new UBigInteger(value);
        }

        [CLSCompliant(false)]
        public static implicit operator UBigInteger(ushort value)
        {
            return new UBigInteger(value);
        }

        [CLSCompliant(false)]
        public static implicit operator UBigInteger(uint value)
        {
            return new UBigInteger(value);
        }

        [CLSCompliant(false)]
        public static implicit operator UBigInteger(ulong value)
        {
            return new UBigInteger(value);
        }

        /// <summary>
        /// The conversions from signed and floating types are explicit, because the constructors
        /// throw ArgumentException for negative input.
        /// </summary>
        [CLSCompliant(false)]
        public static explicit operator UBigInteger(sbyte value)
        {
            return new UBigInteger(value);
        }

        public static explicit operator UBigInteger(short value)
        {
            return new UBigInteger(value);
        }

        public static explicit operator UBigInteger(int value)
        {
            return new UBigInteger(value);
        }

        public static explicit operator UBigInteger(long value)
        {
            return new UBigInteger(value);
        }

        public static explicit operator UBigInteger(float value)
        {
            return new UBigInteger(value);
        }

        public static explicit operator UBigInteger(double value)
        {
            return new UBigInteger(value);
        }

        public static explicit operator UBigInteger(decimal value)
        {
            return new UBigInteger(value);
        }

        /// <summary>
        /// The equality operators use the static Equals, so two null operands compare equal.
        /// </summary>
        public static bool operator ==(UBigInteger a, UBigInteger b)
        {
            return Equals(a, b);
        }

        public static bool operator !=(UBigInteger a, UBigInteger b)
        {
            return !Equals(a, b);
        }

        public static bool operator >(UBigInteger a, UBigInteger b)
        {
            return Compare(a, b) > 0;
        }

        public static bool operator <(UBigInteger a, UBigInteger b)
        {
            return Compare(a, b) < 0;
        }

        public static bool operator >=(UBigInteger a, UBigInteger b)
        {
            return Compare(a, b) >= 0;
        }

        public static bool operator <=(UBigInteger a, UBigInteger b)
        {
            return Compare(a, b) <= 0;
        }

        /// <summary>
        /// The shift operators accept negative amounts, which reverse the direction.
        /// </summary>
        public static UBigInteger operator <<(UBigInteger a, int b)
        {
            return LeftShift(a, b);
        }

        public static UBigInteger operator >>(UBigInteger a, int b)
        {
            return RightShift(a, b);
        }

        public static UBigInteger operator ^(UBigInteger a, UBigInteger b)
        {
            return Xor(a, b);
        }

        public static UBigInteger operator |(UBigInteger a, UBigInteger b)
        {
            return BitwiseOr(a, b);
        }

        public static UBigInteger operator &(UBigInteger a, UBigInteger b)
        {
            return BitwiseAnd(a, b);
        }

        public static UBigInteger operator +(UBigInteger a)
        {
            return a;
        }

        /// <summary>
        /// ++ and -- return new instances through Add and Subtract.
        /// </summary>
        public static UBigInteger operator ++(UBigInteger a)
        {
            return Add(a, 1);
        }

        /// <summary>
        /// Decrementing zero throws OverflowException from Subtract.
        /// </summary>
        public static UBigInteger operator --(UBigInteger a)
        {
            return Subtract(a, 1);
        }

        public static UBigInteger operator +(UBigInteger a, UBigInteger b)
        {
            return Add(a, b);
        }

        public static UBigInteger operator -(UBigInteger a, UBigInteger b)
        {
            return Subtract(a, b);
        }

        public static UBigInteger operator *(UBigInteger a, UBigInteger b)
        {
            return Multiply(a, b);
        }

        public static UBigInteger operator /(UBigInteger a, UBigInteger b)
        {
            return Divide(a, b);
        }

        public static UBigInteger operator %(UBigInteger a, UBigInteger b)
        {
            return Mod(a, b);
        }
        #endregion

        #endregion

        #endregion

        #region Constructor

        /// <summary>
        /// CreateInstance uses this constructor and then assigns both fields itself.
        /// </summary>
        public UBigInteger()
        {
            _length = 0;
        }
        /// <summary>
        /// Zero gets an empty array and _length 0, which keeps the trimmed form.
        /// </summary>
        [CLSCompliant(false)]
        public UBigInteger(uint value)
        {
            if (value == 0)
            {
                _length = 0;
                _values = new uint[_length];
            }
            else
            {
                _length = 1;

                _values = new uint[_length];

                _values[0] = value;
            }
        }

        /// <summary>
        /// Values above uint.MaxValue take two words, low word first.
        /// </summary>
        [CLSCompliant(false)]
        public UBigInteger(ulong value)
        {
            if (value == 0)
            {
                _length = 0;
                _values = new uint[_length];
            }
            else if (value <= uint.MaxValue)
            {
                _length = 1;

                _values = new uint[_length];

                _values[0] = (uint)value;
            }
            else
            {
                _length = 2;

                _values = new uint[_length];

                _values[0] = (uint)value;
                _values[1] = (uint)(value >> 32);
            }
        }

        /// <summary>
        /// Negative input throws ArgumentException, because the type holds only non-negative
        /// values.
        /// </summary>
        public UBigInteger(int value)
        {
            if (value < 0) throw new ArgumentException();

            if (value == 0)
            {
                _length = 0;
                _values = new uint[_length];
            }
            else
            {
                _length = 1;

                _values = new uint[_length];

                _values[0] = (uint)value;
            }
        }

        public UBigInteger(long value)
        {
            if (value < 0) throw new ArgumentException();

            if (value == 0)
            {
                _length = 0;
                _values = new uint[_length];
            }
            else if (value <= uint.MaxValue)
            {
                _length = 1;

                _values = new uint[_length];

                _values[0] = (uint)value;
            }
            else
            {
                _length = 2;

                _values = new uint[_length];

                _values[0] = (uint)value;
                _values[1] = (uint)(value >> 32);
            }
        }

        /// <summary>
        /// Negative input throws. The "0" format rounds the value to a whole number, and Parse
        /// reads that text back with the current culture.
        /// </summary>
        public UBigInteger(double value)
        {
            if (value < 0) throw new ArgumentException();

            var v = Parse(value.ToString("0"));

            _values = v._values;
            _length = v._length;
        }

        public UBigInteger(decimal value)
        {
            if (value < 0) throw new ArgumentException();

            var v = Parse(value.ToString("0"));

            _values = v._values;
            _length = v._length;
        }

        /// <summary>
        /// Reads bytes least significant first, four per word, and ends with a partial word of one
        /// to three bytes. For example, the bytes 00 01 00 00 01 give the words [0x100, 1]. This is
        /// the layout GetBytes writes.
        /// </summary>
        public UBigInteger(byte[] data)
        {
            // The word count is rounded up, so a trailing partial group still gets a word.
            _length = data.Length + 3 >> 2;

            _values = new uint[_length];

            int i = 0;

            // Only complete four-byte groups are read here; the partial group is handled below.
            while (i < data.Length - 3)
            {
                _values[i >> 2] = data[i] + ((uint)data[i + 1] << 8) + ((uint)data[i + 2] << 16) + ((uint)data[i + 3] << 24);
                i += 4;
            }

            // The 1 to 3 leftover bytes fill the low bytes of the last word.
            if (i + 1 == data.Length)
                _values[i >> 2] = data[i];
            else if (i + 2 == data.Length)
                _values[i >> 2] = data[i] + ((uint)data[i + 1] << 8);
            else if (i + 3 == data.Length)
                _values[i >> 2] = data[i] + ((uint)data[i + 1] << 8) + ((uint)data[i + 2] << 16);
            
            _length = _values.Length;

            while (_length > 0 && _values[_length - 1] == 0) --_length;

        }

        /// <summary>
        /// Copies only the significant words, so later changes to data do not affect the value.
        /// </summary>
        [CLSCompliant(false)]
        public UBigInteger(uint[] data)
        {
            _length = data.Length;

            while (_length > 0 && data[_length - 1] == 0) --_length;

            _values = new uint[_length];

            Array.Copy(data, 0, _values, 0, _length);
        }

        /// <summary>
        /// Throws ArgumentException for text that Parse rejects.
        /// </summary>
        public UBigInteger(string value)
        {
            var temp = Parse(value);
            _values = temp._values;
            _length = temp._length;
        }

        #endregion

        #region Instance Properties
        public bool IsZero { get { return _length == 0; } }
        /// <summary>
        /// True only for the value one.
        /// </summary>
        public bool IsUnit
        {
            get
            {
                if (_length != 1) return false;
                else return _values[0] == 1;
            }
        }
        public bool IsOdd { get { return _length != 0 && (_values[0] & 1) != 0; } }
        /// <summary>
        /// Zero counts as even.
        /// </summary>
        public bool IsEven { get { return _length == 0 || (_values[0] & 1) == 0; } }
        public int UInt32Length { get { return _length; } }

        #endregion

        #region Instance APIs

        public byte[] GetBytes()
        {
            return GetBytes(this);
        }

        public long BitLength()
        {
            return BitLength(this);
        }

        public long BitCount()
        {
            return BitCount(this);
        }

        public UBigInteger LeftShift(long b)
        {
            return UBigInteger.LeftShift(this, b);
        }

        public UBigInteger RightShift(long b)
        {
            return UBigInteger.RightShift(this, b);
        }

        public UBigInteger DivRem(UBigInteger divisor, out UBigInteger remainder)
        {
            return UBigInteger.DivRem(this, divisor, out remainder);
        }

        public UBigInteger Square()
        {
            return UBigInteger.Square(this);
        }

        public UBigInteger FloorSqrt()
        {
            return UBigInteger.FloorSqrt(this);
        }

        public UBigInteger Pow(int exponent)
        {
            return UBigInteger.Pow(this, exponent);
        }

        public UBigInteger ModPow(UBigInteger exponent, UBigInteger m)
        {
            return UBigInteger.ModPow(this, exponent, m);
        }

        public UBigInteger ModInverse(UBigInteger m)
        {
            return UBigInteger.ModInverse(this, m);
        }

        public bool IsProbablePrime(int certainty)
        {
            return UBigInteger.IsProbablePrime(this, certainty);
        }

        #endregion

        #region Overloads

        /// <summary>
        /// A non-UBigInteger argument becomes null through as, so it compares unequal.
        /// </summary>
        public override bool Equals(object obj)
        {
            return UBigInteger.Equals(this, obj as UBigInteger);
        }

        public override int GetHashCode()
        {
            return UBigInteger.GetHashCode(this);
        }

        public override string ToString()
        {
            return ToString(null, null);
        }

        public bool Equals(UBigInteger other)
        {
            return UBigInteger.Equals(this, other);
        }

        /// <summary>
        /// A null or non-UBigInteger argument becomes null, and this value orders above it.
        /// </summary>
        public int CompareTo(object obj)
        {
            return UBigInteger.Compare(this, obj as UBigInteger);
        }

        public int CompareTo(UBigInteger other)
        {
            return UBigInteger.Compare(this, other);
        }

        #endregion

        #region IConvertible
        bool IConvertible.ToBoolean(IFormatProvider provider)
        {
            return ToBoolean(this);
        }

        byte IConvertible.ToByte(IFormatProvider provider)
        {
            return ToByte(this);
        }

        char IConvertible.ToChar(IFormatProvider provider)
        {
            return ToChar(this);
        }

        ushort IConvertible.ToUInt16(IFormatProvider provider)
        {
            return ToUInt16(this);
        }

        uint IConvertible.ToUInt32(IFormatProvider provider)
        {
            return ToUInt32(this);
        }

        ulong IConvertible.ToUInt64(IFormatProvider provider)
        {
            return ToUInt64(this);
        }

        sbyte IConvertible.ToSByte(IFormatProvider provider)
        {
            return ToSByte(this);
        }

        short IConvertible.ToInt16(IFormatProvider provider)
        {
            return ToInt16(this);
        }

        int IConvertible.ToInt32(IFormatProvider provider)
        {
            return ToInt32(this);
        }

        long IConvertible.ToInt64(IFormatProvider provider)
        {
            return ToInt64(this);
        }

        float IConvertible.ToSingle(IFormatProvider provider)
        {
            return ToSingle(this);
        }

        double IConvertible.ToDouble(IFormatProvider provider)
        {
            return ToDouble(this);
        }

        decimal IConvertible.ToDecimal(IFormatProvider provider)
        {
            return ToDecimal(this);
        }

        DateTime IConvertible.ToDateTime(IFormatProvider provider)
        {
            throw new InvalidCastException();
        }

        public string ToString(IFormatProvider provider)
        {
            return ToString(null, provider);
        }

        /// <summary>
        /// Chooses the IConvertible member by the requested type. string uses the provider, while
        /// Object and the exact runtime type return the instance itself.
        /// </summary>
        object IConvertible.ToType(Type conversionType, IFormatProvider provider)
        {
            IConvertible obj = this;
            if (conversionType == null)
                throw new ArgumentNullException("conversionType");
            else if (obj.GetType() == conversionType)
                return obj;
            else if (conversionType == typeof(bool))
                return obj.ToBoolean(provider);
            else if (conversionType == typeof(char))
                return obj.ToChar(provider);
            else if (conversionType == typeof(sbyte))
                return obj.ToSByte(provider);
            else if (conversionType == typeof(byte))
                return obj.ToByte(provider);
            else if (conversionType == typeof(short))
                return obj.ToInt16(provider);
            else if (conversionType == typeof(ushort))
                return obj.ToUInt16(provider);
            else if (conversionType == typeof(int))
                return obj.ToInt32(provider);
            else if (conversionType == typeof(uint))
                return obj.ToUInt32(provider);
            else if (conversionType == typeof(long))
                return obj.ToInt64(provider);
            else if (conversionType == typeof(ulong))
                return obj.ToUInt64(provider);
            else if (conversionType == typeof(float))
                return obj.ToSingle(provider);
            else if (conversionType == typeof(double))
                return obj.ToDouble(provider);
            else if (conversionType == typeof(decimal))
                return obj.ToDecimal(provider);
            else if (conversionType == typeof(DateTime))
                return obj.ToDateTime(provider);
            else if (conversionType == typeof(string))
                return obj.ToString(provider);
            else if (conversionType == typeof(Object))
                return obj;
            else
                throw new InvalidCastException("cannot cast from " + GetType().FullName + " to " + conversionType.FullName);
        }

        /// <summary>
        /// Reported as Object because no built-in TypeCode stands for this type.
        /// </summary>
        TypeCode IConvertible.GetTypeCode()
        {
            return TypeCode.Object;
        }
        #endregion

        #region IFormattable

        /// <summary>
        /// Passes this instance to NumberFormatter together with the provider's NumberFormatInfo,
        /// or the current culture's when provider is null.
        /// </summary>
        public string ToString(string format, IFormatProvider provider)
        {
            return NumberFormatter.Format(this, format, NumberFormatInfo.GetInstance(provider));
        }

        /// <summary>
        /// Returns 1 for any non-zero value and 0 for zero.
        /// </summary>
        int IFormattableNumber.GetSign()
        {
            if (!IsZero) return +1;
            return 0;
        }

        /// <summary>
        /// The top word is written without padding and every lower word as exactly eight
        /// hexadecimal digits. For example, the words [0xAB, 1] give "1000000ab" in lowercase.
        /// </summary>
        string IFormattableNumber.ToHexadecimalString(bool uppercase)
        {
            if (IsZero) return "0";

            uint[] val = UBigInteger.ToUInt32Array(this);
            string f = uppercase ? "X0" : "x0";
            string s = uppercase ? "X8" : "x8";
            StringBuilder sb = new StringBuilder(val.Length * 8);

            sb.Append(val[val.Length - 1].ToString(f));

            for (int i = val.Length - 2; i >= 0; i--) sb.Append(val[i].ToString(s));

            return sb.ToString();
        }

        /// <summary>
        /// Builds a NumberBuffer of decimal digits with Scale giving the position of the decimal
        /// point.
        /// </summary>
        NumberBuffer IFormattableNumber.ToDecimalDigits(bool exponential, int precision)
        {
            var n = new NumberBuffer();

            // Exponential mode keeps precision significant digits, rounded half up, and sets Scale
            // to the digit count of the value.
            if (exponential)
            {
                if (this.IsZero)
                {
                    n.Scale = 0;
                    n.IsNonNegative = true;
                    n.Digits = "0";

                    return n;
                }

                var v = this;
                // Estimates the digit count from the bit length, then adjusts it so that x =
                // 10^exp is the smallest power of ten above v, which makes exp the number of
                // decimal digits.
                int exp = (int)(Math.Floor(Math.Log10(2) * v.BitLength()));
                var x = Pow(10, exp);

                while(x > v)
                {
                    x /= 10;
                    --exp;
                }

                while(x <= v)
                {
                    x *= 10;
                    ++exp;
                }

                // v * 10^precision / x leaves precision digits, and the remainder is compared with
                // half of x to round half up.
                var K = Pow(10, precision);

                v = v * K;

                uint remain;

                var q = v.DivRem(x, out UBigInteger r); // v == q * x + r
                var cmp = r.CompareTo(x.RightShift(1));

                if (cmp >= 0)
                {
                    ++q;
                    // Rounding can carry into an extra digit. The digits then become 10^(precision
                    // - 1) and exp grows by one. For example, 9995 with precision 3: 9995000 /
                    // 10000 = 999 remainder 5000, which rounds up to 1000 = K, giving 100 with exp
                    // 5.
                    if (q >= K)
                    {
                        q = K / 10;
                        ++exp;
                    }
                }

                var value = q;

                // Peels off base-10^9 chunks from the bottom. Each lower chunk is written as
                // exactly nine digits and the top chunk without padding, and the list is joined in
                // reverse. For example, 1234567890 gives "234567890" and then "1", joined as
                // "1234567890".
                uint y = 1000000000;

                List<string> list = new List<string>((int)(this._length * 9.633));

                value = UBigInteger.DivRem(value, y, out remain);

                while (!value.IsZero)
                {
                    list.Add(remain.ToString("000000000", CultureInfo.InvariantCulture));

                    value = UBigInteger.DivRem(value, y, out remain);
                }

                list.Add(remain.ToString("0", CultureInfo.InvariantCulture));

                StringBuilder sb = new StringBuilder(list.Count * 9);

                for (int i = list.Count - 1; i >= 0; i--) sb.Append(list[i]);

                n.IsNonNegative = true;
                n.Scale = exp;
                n.Digits = sb.ToString();

                return n;
            }
            else
            {
                // A non-negative precision keeps every digit, and Scale equals the digit count.
                if(precision >= 0)
                {
                    var value = this;

                    uint remain;

                    uint y = 1000000000;

                    List<string> list = new List<string>((int)(this._length * 9.633));

                    value = UBigInteger.DivRem(value, y, out remain);

                    while (!value.IsZero)
                    {
                        list.Add(remain.ToString("000000000", CultureInfo.InvariantCulture));

                        value = UBigInteger.DivRem(value, y, out remain);
                    }

                    list.Add(remain.ToString("0", CultureInfo.InvariantCulture));

                    StringBuilder sb = new StringBuilder(list.Count * 9);

                    for (int i = list.Count - 1; i >= 0; i--) sb.Append(list[i]);

                    n.IsNonNegative = true;
                    n.Scale = sb.Length;
                    n.Digits = sb.ToString();

                    return n;
                }
                else
                {
                    // A negative precision rounds away the last -precision digits, rounding half
                    // up, and adds their count back to Scale.
                    var K = Pow(10, -precision);
                    var q = this.DivRem(K, out UBigInteger r);
                    var cmp = r.CompareTo(K.RightShift(1));

                    if (cmp >= 0)
                        q++;

                    var value = q;

                    uint remain;

                    uint y = 1000000000;

                    List<string> list = new List<string>((int)(this._length * 9.633));

                    value = UBigInteger.DivRem(value, y, out remain);

                    while (!value.IsZero)
                    {
                        list.Add(remain.ToString("000000000", CultureInfo.InvariantCulture));

                        value = UBigInteger.DivRem(value, y, out remain);
                    }

                    list.Add(remain.ToString("0", CultureInfo.InvariantCulture));

                    StringBuilder sb = new StringBuilder(list.Count * 9);

                    for (int i = list.Count - 1; i >= 0; i--) sb.Append(list[i]);

                    n.IsNonNegative = true;
                    // Example, 12345 with precision -2: K = 100, and 12345 / 100 = 123 remainder
                    // 45, which is below 50. That gives Digits "123" and Scale 3 + 2 = 5.
                    n.Scale = sb.Length - precision;
                    n.Digits = sb.ToString();

                    return n;
                }
            }
        }

        /// <summary>
        /// Default precision used for general formatting of this type.
        /// </summary>
        int IFormattableNumber.DefaultGeneralFormatPrecision
        {
            get
            {
                return 40;
            }
        }

        /// <summary>
        /// Plain decimal digits of the value, built with the same base-10^9 chunking; zero gives
        /// "0".
        /// </summary>
        string IFormattableNumber.ToRoundtripDigits(System.Globalization.NumberFormatInfo info)
        {
            var value = this;

            uint remain;

            uint y = 1000000000;

            List<string> list = new List<string>((int)(this._length * 9.633));

            value = UBigInteger.DivRem(value, y, out remain);

            while(!value.IsZero)
            {
                list.Add(remain.ToString("000000000", CultureInfo.InvariantCulture));

                value = UBigInteger.DivRem(value, y, out remain);
            }

            list.Add(remain.ToString("0", CultureInfo.InvariantCulture));

            StringBuilder sb = new StringBuilder(list.Count * 9);

            for (int i = list.Count - 1; i >= 0; i--) sb.Append(list[i]);

            return sb.ToString();
        }

        #endregion

        #region Test Code

        /// <summary>
        /// Modulus and tables for Multiply_INTFFT_64. Z_P feeds the forward butterflies and ZI_P
        /// the inverse ones, and NI_P[m] scales each pointwise product for a transform of 2^m
        /// points. The Q set below is used the same way for the second residue.
        /// </summary>
        private static ulong P = 18446744069414584321ul;

        private static ulong[] Z_P = new ulong[]
        {
            1ul, 18446744069414584320ul, 281474976710656ul, 18446744069397807105ul, 17293822564807737345ul, 70368744161280ul, 549755813888ul, 17870292113338400769ul,
            13797081185216407910ul, 1803076106186727246ul, 11353340290879379826ul, 455906449640507599ul, 17492915097719143606ul, 1532612707718625687ul, 16207902636198568418ul, 17776499369601055404ul,
            6115771955107415310ul, 12380578893860276750ul, 9306717745644682924ul, 18146160046829613826ul, 3511170319078647661ul, 17654865857378133588ul, 5416168637041100469ul, 16905767614792059275ul,
            9713644485405565297ul, 5456943929260765144ul, 17096174751763063430ul, 1213594585890690845ul, 6414415596519834757ul, 16116352524544190054ul, 9123114210336311365ul, 4614640910117430873ul,
            1753635133440165772ul
        };

        private static ulong[] ZI_P = new ulong[]
        {
            1ul, 18446744069414584320ul, 18446462594437873665ul, 1099511627520ul, 68719476736ul, 18446744069414322177ul, 18302628881338728449ul, 18442240469787213841ul,
            2117504431143841456ul, 4459017075746761332ul, 4295002282146690441ul, 8548973421900915981ul, 11164456749895610016ul, 3968367389790187850ul, 4654242210262998966ul, 1553425662128427817ul,
            7868944258580147481ul, 14744321562856667967ul, 2513567076326282710ul, 5089696809409609209ul, 17260140776825220475ul, 11898519751787946856ul, 15307271466853436433ul, 5456584715443070302ul,
            1219213613525454263ul, 13843946492009319323ul, 16884827967813875098ul, 10516896061424301529ul, 4514835231089717636ul, 16488041148801377373ul, 16303955383020744715ul, 10790884855407511297ul,
            8554224884056360729ul
        };

        private static ulong[] NI_P = new ulong[]
        {
            1ul, 9223372034707292161ul, 13835058052060938241ul, 16140901060737761281ul, 17293822565076172801ul, 17870283317245378561ul, 18158513693329981441ul, 18302628881372282881ul,
            18374686475393433601ul, 18410715272404008961ul, 18428729670909296641ul, 18437736870161940481ul, 18442240469788262401ul, 18444492269601423361ul, 18445618169508003841ul, 18446181119461294081ul,
            18446462594437939201ul, 18446603331926261761ul, 18446673700670423041ul, 18446708885042503681ul, 18446726477228544001ul, 18446735273321564161ul, 18446739671368074241ul, 18446741870391329281ul,
            18446742969902956801ul, 18446743519658770561ul, 18446743794536677441ul, 18446743931975630881ul, 18446744000695107601ul, 18446744035054845961ul, 18446744052234715141ul, 18446744060824649731ul,
            18446744065119617026ul
        };

        private static ulong Q = 18446744056529682433ul;

        private static ulong[] Z_Q = new ulong[]
        {
            1ul, 18446744056529682432ul, 4273314188608510168ul, 13455455809033722247ul, 14770582847055432363ul, 18004463517987380651ul, 4861376383795713480ul, 2862485805805758562ul,
            1885417118967681750ul, 6154681394908582640ul, 8532062107706428374ul, 1765213255664095397ul, 2551094903968242672ul, 14792374405362634223ul, 4353693519919430624ul, 8829016578902784616ul,
            13411782404561976566ul, 3098707799722396557ul, 16719802003297781424ul, 4238833606503710557ul, 7391627980840327614ul, 9283827809970865086ul, 10378511097010005392ul, 1135910111286530424ul,
            10546379127569381875ul, 15811218209749987497ul, 16535923301068540632ul, 3076013319224440772ul, 2997013778145393899ul, 10058931270353816025ul, 3754965175529303693ul, 1196351234150955959ul,
            9250378454391169702ul
        };

        private static ulong[] ZI_Q = new ulong[]
        {
            1ul, 18446744056529682432ul, 14173429867921172265ul, 4991569722472474234ul, 4189393947364912305ul, 13353638112128477136ul, 16909600798009750060ul, 5181293789115687140ul,
            8455923951893908411ul, 13696924964561466327ul, 5819636897440213275ul, 1843554543949730280ul, 2183846425973631135ul, 13244011011566388674ul, 12466952642130689508ul, 1834950812290259083ul,
            14888431384641030642ul, 59832760608754686ul, 2128417066836631618ul, 13152445755622193593ul, 5699592878169204386ul, 11400897123714999015ul, 5810939302230545379ul, 7741544160211789996ul,
            4833607668763422350ul, 9760121313382972324ul, 13435750737180373281ul, 1623724091639245625ul, 11476167144132521424ul, 1772595552121370261ul, 9798418456889853333ul, 13706218141689968871ul,
            8419956307030695549ul
        };

        private static ulong[] NI_Q = new ulong[]
        {
            1ul, 9223372028264841217ul, 13835058042397261825ul, 16140901049463472129ul, 17293822552996577281ul, 17870283304763129857ul, 18158513680646406145ul, 18302628868588044289ul,
            18374686462558863361ul, 18410715259544272897ul, 18428729658036977665ul, 18437736857283330049ul, 18442240456906506241ul, 18444492256718094337ul, 18445618156623888385ul, 18446181106576785409ul,
            18446462581553233921ul, 18446603319041458177ul, 18446673687785570305ul, 18446708872157626369ul, 18446726464343654401ul, 18446735260436668417ul, 18446739658483175425ul, 18446741857506428929ul,
            18446742957018055681ul, 18446743506773869057ul, 18446743781651775745ul, 18446743919090729089ul, 18446743987810205761ul, 18446744022169944097ul, 18446744039349813265ul, 18446744047939747849ul,
            18446744052234715141ul
        };

        /// <summary>
        /// Used by Multiply_INTFFT_64 to combine the P and Q residues of each coefficient into one
        /// value reduced modulo QP.
        /// </summary>
        private static UBigInteger InvPModQ_Mul_P = new UBigInteger(new uint[] { 2863311533u, 1431655758u, 2863311538u, 4294967290u });

        private static UBigInteger QP = new UBigInteger(new uint[] { 1u, 4294967291u, 5u, 4294967291u });

        /// <summary>
        /// 16-bit modulus pair and tables for Multiply_INTFFT_32, used like the 64-bit set. PQ16
        /// and PQInvP16 combine the two residues.
        /// </summary>
        private static uint P16 = 4293918721u;

        private static uint[] Z_P16 = new uint[]
        {
            1u, 4293918720u, 4256816851u, 3552333009u, 3487364388u, 657558289u, 3093527296u, 955468005u, 3561708150u,
            1511387004u, 1591589881u, 580727600u, 2039246190u, 1372001316u, 4225195708u, 1771079907u, 3566352214u
        };

        private static uint[] ZI_P16 = new uint[]
        {
            1u, 4293918720u, 37101870u, 3598607238u, 3453551898u, 968005177u, 3256287785u, 3662366743u, 735471256u,
            3109781781u, 235369384u, 3942805097u, 846077029u, 2933510616u, 1860042600u, 2086549415u, 3728609199u
        };

        private static uint[] NI_P16 = new uint[]
        {
            1u, 2146959361u, 3220439041u, 3757178881u, 4025548801u, 4159733761u, 4226826241u, 4260372481u, 4277145601u,
            4285532161u, 4289725441u, 4291822081u, 4292870401u, 4293394561u, 4293656641u, 4293787681u, 4293853201u
        };

        private static uint Q16 = 4292804609u;

        private static uint[] Z_Q16 = new uint[]
        {
            1u, 4292804608u, 415614738u, 1183302300u, 3352042380u, 997108898u, 4278262493u, 3440735660u, 544394868u,
            1597119640u, 3674836957u, 3033950541u, 4034572354u, 1347741218u, 1406853606u, 884361173u, 272972182u
        };

        private static uint[] ZI_Q16 = new uint[]
        {
            1u, 4292804608u, 3877189871u, 4044170736u, 2085446378u, 3114370157u, 2986597124u, 1098290095u, 4036328777u,
            3993650180u, 1250755232u, 1150028033u, 1741787625u, 2878642086u, 3051619434u, 3578489243u, 1894137942u
        };

        private static uint[] NI_Q16 = new uint[]
        {
            1u, 2146402305u, 3219603457u, 3756204033u, 4024504321u, 4158654465u, 4225729537u, 4259267073u, 4276035841u,
            4284420225u, 4288612417u, 4290708513u, 4291756561u, 4292280585u, 4292542597u, 4292673603u, 4292739106u
        };

        private static UBigInteger PQ16 = new UBigInteger(new uint[] { 4291756033u, 4291756561u });

        private static UBigInteger PQInvP16 = new UBigInteger(new uint[] { 248339037u, 3029471368u });

        /// <summary>
        /// 48-bit modulus pair and tables for Multiply_INTFFT_48, reduced by ModMul48_P and
        /// ModMul48_Q and combined through PQ48 and PQInvP48.
        /// </summary>
        private static ulong P48 = 281467460517889ul;

        private static ulong Q48 = 281451354390529ul;

        private static ulong[] Z_P48 = new ulong[]
        {
            1ul, 281467460517888ul, 1099515821696ul, 19646382787959ul, 256284820236297ul, 122810965813042ul, 93034200385786ul, 100085553919506ul,
            226264122890889ul, 260315611504359ul, 197030935286913ul, 170064361499444ul, 226402000026754ul, 220945566778338ul, 14005565891076ul, 68664011212519ul,
            119391823612954ul, 275108070377055ul, 129927855653725ul, 146507645122267ul, 2128410980187ul, 75745770472134ul, 79122831180270ul, 81713463891414ul,
            195010470863305ul, 124019837090361ul, 52322900908475ul, 244190467416106ul, 186086755612770ul, 170055652094220ul, 144971287456669ul, 54324716203221ul,
            164119423837546ul
        };

        private static ulong[] ZI_P48 = new ulong[]
        {
            1ul, 281467460517888ul, 280367944696193ul, 130465014979073ul, 153182066319322ul, 271161026416391ul, 262758618590408ul, 271902039461394ul,
            27341083167892ul, 505101561050ul, 8278061071796ul, 135123063997985ul, 22160009171874ul, 24794945946646ul, 243345075862115ul, 11661351233745ul,
            168776305499557ul, 243127636655895ul, 29001852675813ul, 241399953461568ul, 124868866822905ul, 105567740355551ul, 173298379720773ul, 170452223233751ul,
            31033096397947ul, 199208672783263ul, 113573062214635ul, 173495372922058ul, 201775041471881ul, 116821400898578ul, 203013129168770ul, 87333653101955ul,
            166717443439751ul
        };

        private static ulong[] NI_P48 = new ulong[]
        {
            1ul, 140733730258945ul, 211100595388417ul, 246284027953153ul, 263875744235521ul, 272671602376705ul, 277069531447297ul, 279268495982593ul,
            280367978250241ul, 280917719384065ul, 281192589950977ul, 281330025234433ul, 281398742876161ul, 281433101697025ul, 281450281107457ul, 281458870812673ul,
            281463165665281ul, 281465313091585ul, 281466386804737ul, 281466923661313ul, 281467192089601ul, 281467326303745ul, 281467393410817ul, 281467426964353ul,
            281467443741121ul, 281467452129505ul, 281467456323697ul, 281467458420793ul, 281467459469341ul, 281467459993615ul, 281467460255752ul, 140733730127876ul,
            70366865063938ul
        };

        private static ulong[] Z_Q48 = new ulong[]
        {
            1ul, 281451354390528ul, 76993244559650ul, 51074040777160ul, 233657673572774ul, 86022678113206ul, 243900527034298ul, 244103201018915ul,
            222259033755719ul, 222596243071745ul, 23967283252187ul, 206061998674542ul, 228947366119430ul, 35602085636830ul, 91529059110427ul, 72755567227562ul,
            224981818710023ul, 28168548155729ul, 259076405379418ul, 36640538576652ul, 233348770719098ul, 138293000319385ul, 214542515672635ul, 122498609346653ul,
            25210620302795ul, 125495381367724ul, 209804354620337ul, 48852791820261ul, 260894969191460ul, 134595083038908ul, 81390484121963ul, 275274125349323ul,
            57721376540349ul
        };

        private static ulong[] ZI_Q48 = new ulong[]
        {
            1ul, 281451354390528ul, 204458109830879ul, 180282188457002ul, 239406827647874ul, 11059490251255ul, 58732620660354ul, 255540545459390ul,
            219713922816759ul, 213022960932761ul, 163035295694604ul, 76905866690921ul, 100776951009648ul, 216397002356808ul, 229535444647680ul, 264643414017046ul,
            10651069450954ul, 142323823638193ul, 279616056277147ul, 246364831427322ul, 109006037266944ul, 79737650927487ul, 170662952966184ul, 19475918522971ul,
            76936095223756ul, 237216878203449ul, 186156295483763ul, 79908101029500ul, 140058005415615ul, 165538486792419ul, 74452998744775ul, 87082789631335ul,
            144689649912841ul
        };

        private static ulong[] NI_Q48 = new ulong[]
        {
            1ul, 140725677195265ul, 211088515792897ul, 246269935091713ul, 263860644741121ul, 272655999565825ul, 277053676978177ul, 279252515684353ul,
            280351935037441ul, 280901644713985ul, 281176499552257ul, 281313926971393ul, 281382640680961ul, 281416997535745ul, 281434175963137ul, 281442765176833ul,
            281447059783681ul, 281449207087105ul, 281450280738817ul, 281450817564673ul, 281451085977601ul, 281451220184065ul, 281451287287297ul, 281451320838913ul,
            281451337614721ul, 281451346002625ul, 281451350196577ul, 281451352293553ul, 281451353342041ul, 281451353866285ul, 281451354128407ul, 281451354259468ul,
            140725677129734ul
        };

        private static UBigInteger PQInvP48 = new UBigInteger(new uint[] { 3650704727u, 2827673049u, 858898433u });

        private static UBigInteger PQ48 = new UBigInteger(new uint[] { 3221225473u, 2684485624u, 4294492169u });

        /// <summary>
        /// The same bit-reversal permutation as FFT_Scramble, over the first 2^m entries of two
        /// arrays at once.
        /// </summary>
        private static void sort_invertbit16(int m, uint[] data1, uint[] data2)
        {
            int n = 1 << m;

            int me = 1, i = 0;

            while (me < n - 1)
            {
                int n1 = n;
                while (n1 > i)
                {
                    n1 >>= 1;
                    i ^= n1;
                }

                if (me < i)
                {
                    var t = data1[me];
                    data1[me] = data1[i];
                    data1[i] = t;

                    t = data2[me];
                    data2[me] = data2[i];
                    data2[i] = t;
                }

                ++me;
            }
        }

        /// <summary>
        /// Three-array form of the same permutation.
        /// </summary>
        private static void sort_invertbit16(int m, uint[] data1, uint[] data2, uint[] data3)
        {
            int n = 1 << m;

            int me = 1, i = 0;

            while (me < n - 1)
            {
                int n1 = n;
                while (n1 > i)
                {
                    n1 >>= 1;
                    i ^= n1;
                }

                if (me < i)
                {
                    var t = data1[me];
                    data1[me] = data1[i];
                    data1[i] = t;

                    t = data2[me];
                    data2[me] = data2[i];
                    data2[i] = t;

                    t = data3[me];
                    data3[me] = data3[i];
                    data3[i] = t;
                }

                ++me;
            }
        }

        /// <summary>
        /// The same permutation over ulong arrays for the 64-bit transform.
        /// </summary>
        private static void sort_invertbit32(int m, ulong[] data1, ulong[] data2)
        {
            int n = 1 << m;

            int me = 1, i = 0;

            while (me < n - 1)
            {
                int n1 = n;
                while (n1 > i)
                {
                    n1 >>= 1;
                    i ^= n1;
                }

                if (me < i)
                {
                    var t = data1[me];
                    data1[me] = data1[i];
                    data1[i] = t;

                    t = data2[me];
                    data2[me] = data2[i];
                    data2[i] = t;
                }

                ++me;
            }
        }

        /// <summary>
        /// The same permutation over ulong arrays for the 48-bit transform.
        /// </summary>
        private static void sort_invertbit48(int m, ulong[] data1, ulong[] data2)
        {
            int n = 1 << m;

            int me = 1, i = 0;

            while (me < n - 1)
            {
                int x = n;
                while (x > i)
                {
                    x >>= 1;
                    i ^= x;
                }

                if (me < i)
                {
                    ulong t = data1[me];
                    data1[me] = data1[i];
                    data1[i] = t;
                    t = data2[me];
                    data2[me] = data2[i];
                    data2[i] = t;
                }

                ++me;
            }
        }

        /// <summary>
        /// Iterative transform modulo p over 2^m entries, which must already be in bit-reversed
        /// order and below p. The first stage combines adjacent pairs by sum and difference.
        /// </summary>
        private static void butterfly16(int m, uint[] data, uint p, uint[] z)
        {
            int n = 1 << m;

            for (int me = 0; me < n; me += 2)
            {
                uint k1, k2;

                // A uint sum that wrapped is smaller than its addend, and subtracting p then gives
                // the sum minus p modulo 2^32. Likewise, a difference that wrapped is larger than
                // the value it came from, and p is added back.
                k1 = data[me] + data[me + 1];
                if (k1 < data[me]) k1 -= p;
                if (k1 >= p) k1 -= p;

                k2 = data[me] - data[me + 1];
                if (k2 > data[me]) k2 += p;
                if (k2 >= p) k2 -= p;

                data[me] = k1;
                data[me + 1] = k2;
            }

            // Each later stage, with half-span n1, multiplies the upper element of each pair by
            // the running factor w before the sum and difference.
            for (int me = 1; me < m; me++)
            {
                int n1 = 1 << me;

                ulong w = 1;

                for (int j = 0; j < n1; j++)
                {
                    int k = 0;
                    while (k < n)
                    {
                        uint k1, k2, k3;

                        // w and the data word are both below 2^32, so their product fits in 64
                        // bits before % p.
                        k1 = (uint)(w * data[j + k + n1] % p);
                        k2 = data[j + k] + k1;
                        if (k2 < data[j + k]) k2 -= p;
                        if (k2 >= p) k2 -= p;

                        k3 = data[j + k] - k1;
                        if (k3 > data[j + k]) k3 += p;
                        if (k3 >= p) k3 -= p;

                        data[j + k] = k2;
                        data[j + k + n1] = k3;

                        k += n1 * 2;
                    }

                    // w starts at one for each stage and is multiplied by z[me + 1] once for each
                    // offset j.
                    w = (w * z[me + 1]) % p;
                }
            }
        }

        /// <summary>
        /// The same transform over 64-bit residues modulo P, with ModMul_P for the factor products.
        /// butterfly32_Q and the 48-bit versions differ only in the modulus and the multiply
        /// routine.
        /// </summary>
        private static void butterfly32_P(int m, ulong[] data, ulong[] z)
        {
            int n = 1 << m;

            for (int i = 0; i < n; i += 2)
            {
                ulong k1, k2;

                k1 = data[i] + data[i + 1];
                if (k1 < data[i]) k1 -= P;
                if (k1 >= P) k1 -= P;

                k2 = data[i] - data[i + 1];
                if (k2 > data[i]) k2 += P;
                if (k2 >= P) k2 -= P;

                data[i] = k1;
                data[i + 1] = k2;
            }

            for (int j = 1; j < m; j++)
            {
                int me = 1 << j;

                ulong w = 1;

                for (int t = 0; t < me; t++)
                {
                    int k = 0;

                    while (k < n)
                    {
                        ulong k1, k2, k3;


                        k2 = ModMul_P(w, data[t + k + me]);
                        k1 = data[t + k] + k2;
                        if (k1 < data[t + k]) k1 -= P;
                        if (k1 >= P) k1 -= P;

                        k3 = data[t + k] - k2;
                        if (k3 > data[t + k]) k3 += P;
                        if (k3 >= P) k3 -= P;

                        data[t + k] = k1;
                        data[t + k + me] = k3;

                        k += me * 2;
                    }

                    w = ModMul_P(w, z[j + 1]);
                }
            }
        }
        
        /// <summary>
        /// Q version of butterfly32_P, using ModMul_Q.
        /// </summary>
        private static void butterfly32_Q(int m, ulong[] data, ulong[] z)
        {
            int n = 1 << m;

            for (int i = 0; i < n; i += 2)
            {
                ulong k1, k2;

                k1 = data[i] + data[i + 1];
                if (k1 < data[i]) k1 -= Q;
                if (k1 >= Q) k1 -= Q;

                k2 = data[i] - data[i + 1];
                if (k2 > data[i]) k2 += Q;
                if (k2 >= Q) k2 -= Q;

                data[i] = k1;
                data[i + 1] = k2;
            }

            for (int j = 1; j < m; j++)
            {
                int me = 1 << j;

                ulong w = 1;

                for (int t = 0; t < me; t++)
                {
                    int k = 0;

                    while (k < n)
                    {
                        ulong k1, k2, k3;

                        k2 = ModMul_Q(w, data[t + k + me]);
                        k1 = data[t + k] + k2;
                        if (k1 < data[t + k]) k1 -= Q;
                        if (k1 >= Q) k1 -= Q;

                        k3 = data[t + k] - k2;
                        if (k3 > data[t + k]) k3 += Q;
                        if (k3 >= Q) k3 -= Q;

                        data[t + k] = k1;
                        data[t + k + me] = k3;

                        k += me * 2;
                    }

                    w = ModMul_Q(w, z[j + 1]);
                }
            }
        }

        /// <summary>
        /// P48 version, using ModMul48_P.
        /// </summary>
        private static void butterfly48_P(int m, ulong[] data, ulong[] z)
        {
            int n = 1 << m;

            for (int i = 0; i < n; i += 2)
            {
                ulong k1, k2;

                k1 = data[i] + data[i + 1];
                if (k1 < data[i]) k1 -= P48;
                if (k1 >= P48) k1 -= P48;

                k2 = data[i] - data[i + 1];
                if (k2 > data[i]) k2 += P48;
                if (k2 >= P48) k2 -= P48;

                data[i] = k1;
                data[i + 1] = k2;
            }

            for (int j = 1; j < m; j++)
            {
                int me = 1 << j;

                ulong w = 1;

                for (int t = 0; t < me; t++)
                {
                    int k = 0;

                    while (k < n)
                    {
                        ulong k1, k2, k3;


                        k2 = ModMul48_P(w, data[t + k + me]);
                        k1 = data[t + k] + k2;
                        if (k1 < data[t + k]) k1 -= P48;
                        if (k1 >= P48) k1 -= P48;

                        k3 = data[t + k] - k2;
                        if (k3 > data[t + k]) k3 += P48;
                        if (k3 >= P48) k3 -= P48;

                        data[t + k] = k1;
                        data[t + k + me] = k3;

                        k += me * 2;
                    }

                    w = ModMul48_P(w, z[j + 1]);
                }
            }
        }

        private static void butterfly48_Q(int m, ulong[] data, ulong[] z)
        {
            int n = 1 << m;

            for (int i = 0; i < n; i += 2)
            {
                ulong k1, k2;

                k1 = data[i] + data[i + 1];
                if (k1 < data[i]) k1 -= Q48;
                if (k1 >= Q48) k1 -= Q48;

                k2 = data[i] - data[i + 1];
                if (k2 > data[i]) k2 += Q48;
                if (k2 >= Q48) k2 -= Q48;

                data[i] = k1;
                data[i + 1] = k2;
            }

            for (int j = 1; j < m; j++)
            {
                int me = 1 << j;

                ulong w = 1;

                for (int t = 0; t < me; t++)
                {
                    int k = 0;

                    while (k < n)
                    {
                        ulong k1, k2, k3;

                        k2 = ModMul48_Q(w, data[t + k + me]);
                        k1 = data[t + k] + k2;
                        if (k1 < data[t + k]) k1 -= Q48;
                        if (k1 >= Q48) k1 -= Q48;

                        k3 = data[t + k] - k2;
                        if (k3 > data[t + k]) k3 += Q48;
                        if (k3 >= Q48) k3 -= Q48;

                        data[t + k] = k1;
                        data[t + k + me] = k3;

                        k += me * 2;
                    }

                    w = ModMul48_Q(w, z[j + 1]);
                }
            }
        }

        /// <summary>
        /// Forms the 128-bit product as z1 (high 64 bits) and y (low 64 bits) from four 32-bit
        /// partial products.
        /// </summary>
        private static ulong ModMul_P(ulong a, ulong b)
        {
            uint t1 = (uint)(a >> 32);
            uint t0 = (uint)a;
            uint s1 = (uint)(b >> 32);
            uint s0 = (uint)b;

            ulong y, z1, z0;

            // The middle partial products are added through z0 so that their carries reach z1
            // without overflowing 64 bits.
            z1 = (ulong)t1 * s1;
            z0 = (ulong)t0 * s0;
            y = z0 & uint.MaxValue;

            z0 = (ulong)t0 * s1 + (z0 >> 32);
            z1 = z1 + (z0 >> 32);

            z0 = (ulong)t1 * s0 + (z0 & uint.MaxValue);
            z1 = z1 + (z0 >> 32);

            y = y & uint.MaxValue | ((z0) << 32);

            // Each pass folds the high part t into the low part as y + (t << 32) - t. The carry
            // and borrow of those steps, plus the bits shifted out, go back into z1 until it is
            // zero. One conditional subtraction then brings y below P.
            while (z1 > 0)
            {
                var t = z1;
                z1 = t >> 32;
                var z = y + (t << 32);

                if (z < y) ++z1;
                y = z - t;
                if (y > z) --z1;
            }

            if (y >= P)
                y -= P;

            return y;
        }

        /// <summary>
        /// Same 128-bit product as ModMul_P.
        /// </summary>
        private static ulong ModMul_Q(ulong a, ulong b)
        {
            uint t1 = (uint)(a >> 32);
            uint t0 = (uint)a;
            uint s1 = (uint)(b >> 32);
            uint s0 = (uint)b;

            ulong y, z1, z0;

            z1 = (ulong)t1 * s1;
            z0 = (ulong)t0 * s0;
            y = z0 & uint.MaxValue;

            z0 = (ulong)t0 * s1 + (z0 >> 32);
            z1 = z1 + (z0 >> 32);

            z0 = (ulong)t1 * s0 + (z0 & uint.MaxValue);
            z1 = z1 + (z0 >> 32);

            y = y & uint.MaxValue | ((z0) << 32);

            // The fold here uses y + (t << 34) - t, with t >> 30 as the bits carried out.
            while (z1 > 0)
            {
                var t = z1;
                z1 = t >> 30;
                var z = y + (t << 34);

                if (z < y) ++z1;
                y = z - t;
                if (y > z) --z1;
            }

            if (y >= Q)
                y -= Q;

            return y;
        }

        /// <summary>
        /// Product of two values that are expected to be below 2^48, kept as lo (the low 48 bits)
        /// and hi (everything above).
        /// </summary>
        private static ulong ModMul48_P(ulong a, ulong b)
        {
            uint t0 = (uint)b;

            ulong lo, hi;

            // With a below 2^48, a times the upper 16 bits of b fits in 64 bits.
            lo = (a & uint.MaxValue) * t0;
            hi = (lo >> 32) + a * (b >> 32) + (a >> 32) * t0;
            lo = lo & uint.MaxValue | ((hi & ushort.MaxValue) << 32);
            hi = (hi >> 16);

            // Each fold takes seven times hi, adds it to lo shifted left 30 bits, subtracts the
            // original hi, and splits the result again at 48 bits. The fold stops when hi is zero,
            // and one conditional subtraction follows.
            while (hi > 0)
            {
                ulong t1 = hi;
                hi = (hi << 2) + (hi << 1) + hi;
                ulong t = lo + (hi << 30);
                hi = (hi >> 34);
                if (t < lo) ++hi;
                lo = (t - t1);
                if (lo > t) --hi;
                hi = (hi << 16) + (lo >> 48);
                lo &= 0x0000ffffffffffff;
            }

            if (lo >= P48) lo -= P48;

            return lo;
        }

        /// <summary>
        /// Same as ModMul48_P, except that hi is multiplied by twenty-two, (hi &lt;&lt; 4) + (hi
        /// &lt;&lt; 2) + (hi &lt;&lt; 1), before the shift by 30.
        /// </summary>
        private static ulong ModMul48_Q(ulong a, ulong b)
        {
            uint t0 = (uint)b;

            ulong lo, hi;

            lo = (a & uint.MaxValue) * t0;
            hi = (lo >> 32) + a * (b >> 32) + (a >> 32) * t0;
            lo = lo & uint.MaxValue | ((hi & ushort.MaxValue) << 32);
            hi = (hi >> 16);

            while (hi > 0)
            {
                ulong t1 = hi;
                hi = (hi << 4) + (hi << 2) + (hi << 1);
                ulong t = lo + (hi << 30);
                hi = (hi >> 34);
                if (t < lo) ++hi;
                lo = (t - t1);
                if (lo > t) --hi;
                hi = (hi << 16) + (lo >> 48);
                lo &= 0x0000ffffffffffff;
            }

            if (lo >= Q48) lo -= Q48;

            return lo;
        }

        /// <summary>
        /// Exact transform multiply with 16-bit digits under two moduli. The digits are
        /// bit-reversed, copied for the second modulus and transformed. The pointwise products are
        /// scaled by NI_P16[m] and NI_Q16[m], bit-reversed again and inverse-transformed. Each
        /// coefficient's two residues are then combined and added into result.
        /// </summary>
        public static UBigInteger Multiply_INTFFT_32 (UBigInteger a, UBigInteger b)
        {
            int n = a._length + b._length;
            int m = 1;

            while (n > (1 << m)) ++m;

            // The extra doubling makes room for two 16-bit digits per word.
            ++m;

            n = 1 << m;

            uint[] x1 = new uint[n], x2 = new uint[n], x3 = new uint[n], x4 = new uint[n], result = new uint[n];

            //split 32bit to 16bit
            int ea, eb;

            ea = 0;
            eb = 0;

            // Each word is split into its low 16 bits and then its high 16 bits, so the digits run
            // least significant first.
            for(int i = 0; i < a._length; ++i)
            {
                x2[ea++] = a._values[i] & 65535;
                x2[ea++] = a._values[i] >> 16;
            }

            for (int i = 0; i < b._length; ++i)
            {
                x4[eb++] = b._values[i] & 65535;
                x4[eb++] = b._values[i] >> 16;
            }

            // x1 and x3 are copied after the reordering, so both moduli start from the same
            // bit-reversed digits.
            sort_invertbit16(m, x2, x4);

            Array.Copy(x2, x1, n);
            Array.Copy(x4, x3, n);

            butterfly16(m, x2, P16, Z_P16);
            butterfly16(m, x4, P16, Z_P16);
            butterfly16(m, x1, Q16, Z_Q16);
            butterfly16(m, x3, Q16, Z_Q16);

            // Residues below 2^32 multiply within 64 bits, and the product is reduced before it is
            // multiplied by the scale factor.
            for(int i = 0; i < n; ++i)
            {
                x2[i] = (uint)((ulong)x2[i] * x4[i] % P16 * NI_P16[m] % P16);
                x1[i] = (uint)((ulong)x1[i] * x3[i] % Q16 * NI_Q16[m] % Q16);
            }

            sort_invertbit16(m, x2, x1);
            butterfly16(m, x2, P16, ZI_P16);
            butterfly16(m, x1, Q16, ZI_Q16);

            // For each coefficient, the two residues are joined into one value by the formula ((x1
            // - x2) * PQInvP16 + x2) mod PQ16, with Q16 added first when x1 < x2 so that the
            // difference stays non-negative.
            for(int i = 0; i < n; ++i)
            {
                UBigInteger temp;

                //CRT
                if (x2[i] == x1[i])
                    temp = (ulong)x2[i];
                else if (x1[i] > x2[i])
                    temp = ((UBigInteger)(x1[i] - x2[i]) * PQInvP16 + x2[i]) % PQ16;
                else
                    temp = (((UBigInteger)Q16 + x1[i] - x2[i]) * PQInvP16 + x2[i]) % PQ16;

                // Coefficient i stands for 2^(16 * i). Even positions start at word i / 2, and odd
                // positions are shifted by 16 bits and start at the same word.
                if ((i & 1) != 0) temp = temp.LeftShift(16);
                
                // InnerAdd carries into the higher words of result, which is sized to the padded
                // transform length.
                InnerAdd(temp._values, 0, temp._length, result, i >> 1);
            }

            return CreateInstance(result);
        }

        /// <summary>
        /// The same transform over whole 32-bit words as 64-bit residues modulo P48 and Q48,
        /// without splitting, and with the tables and reductions of the 48-bit set.
        /// </summary>
        public static UBigInteger Multiply_INTFFT_48(UBigInteger a, UBigInteger b)
        {
            int n = a._length + b._length;
            int m = 1;

            while (n > (1 << m)) ++m;

            // The transform length is the smallest power of two covering the total word count.
            n = 1 << m;

            UBigInteger temp;
            uint[] result = new uint[n];

            ulong[] x2 = new ulong[n], x4 = new ulong[n], x1 = new ulong[n], x3 = new ulong[n];

            // Each word becomes one residue directly, with no digit splitting.
            Array.Copy(a._values, x2, a._length);
            Array.Copy(b._values, x4, b._length);

            sort_invertbit48(m, x2, x4);

            Array.Copy(x2, x1, n);
            Array.Copy(x4, x3, n);

            butterfly48_P(m, x2, Z_P48);
            butterfly48_P(m, x4, Z_P48);
            butterfly48_Q(m, x1, Z_Q48);
            butterfly48_Q(m, x3, Z_Q48);

            for (int i = 0; i < n; ++i)
            {
                ulong x, y;

                x = ModMul48_P(x2[i], x4[i]);
                y = ModMul48_Q(x1[i], x3[i]);

                x2[i] = ModMul48_P(x, NI_P48[m]);
                x1[i] = ModMul48_Q(y, NI_Q48[m]);
            }

            sort_invertbit48(m, x2, x1);
            butterfly48_P(m, x2, ZI_P48);
            butterfly48_Q(m, x1, ZI_Q48);

            for (int i = 0; i < n; ++i)
            {

                // Equal residues are used as they are; otherwise the difference, made non-negative
                // with PQ48, is combined through PQInvP48 and reduced modulo PQ48.
                if (x2[i] == x1[i])
                    temp = x2[i];
                else
                {
                    if (x1[i] > x2[i])
                        temp = x1[i] - x2[i];
                    else
                        temp = PQ48 + x1[i] - x2[i];

                    temp = Mod(temp  * PQInvP48 + x2[i], PQ48);
                }

                InnerAdd(temp._values, 0, temp._length, result, i);
            }
           
            return CreateInstance(result);
        }

        /// <summary>
        /// The same structure as Multiply_INTFFT_48 over the P and Q moduli, with ModMul_P and
        /// ModMul_Q and the 64-bit tables.
        /// </summary>
        public static UBigInteger Multiply_INTFFT_64(UBigInteger a, UBigInteger b)
        {
            int n = a._length + b._length;
            int m = 1;

            while (n > (1 << m)) ++m;            

            n = 1 << m;

            UBigInteger temp;
            uint[] result = new uint[n];
            ulong[] x2 = new ulong[n], x4 = new ulong[n], x1 = new ulong[n], x3 = new ulong[n];

            Array.Copy(a._values, x2, a._length);
            Array.Copy(b._values, x4, b._length);

            sort_invertbit32(m, x2, x4);

            Array.Copy(x2, x1, n);
            Array.Copy(x4, x3, n);

            butterfly32_P(m, x2, Z_P);
            butterfly32_P(m, x4, Z_P);
            butterfly32_Q(m, x1, Z_Q);
            butterfly32_Q(m, x3, Z_Q);

            for(int i = 0; i < n; ++i)
            {
                ulong x, y;

                x = ModMul_P(x2[i], x4[i]);
                y = ModMul_Q(x1[i], x3[i]);

                x2[i] = ModMul_P(x, NI_P[m]);
                x1[i] = ModMul_Q(y, NI_Q[m]);
            }

            sort_invertbit32(m, x2, x1);
            butterfly32_P(m, x2, ZI_P);
            butterfly32_Q(m, x1, ZI_Q);

            // Each coefficient's residues are combined through InvPModQ_Mul_P and reduced modulo
            // QP, with QP added first when x1 < x2, and the result is added into result at word i.
            for(int i = 0; i < n; ++i)
            {
                
                if (x2[i] == x1[i])
                    temp = x2[i];
                else if (x1[i] > x2[i])
                {
                    temp = x1[i] - x2[i];

                    temp = Mod(temp * InvPModQ_Mul_P + x2[i], QP);
                }
                else
                {
                    temp = QP + x1[i] - x2[i];
                    temp = Mod(temp * InvPModQ_Mul_P + x2[i], QP);
                }

                InnerAdd(temp._values, 0, temp._length, result, i);
            }

            return CreateInstance(result);
        }

        #endregion

    }
}
