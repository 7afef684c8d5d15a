/*
 * Contract for a number that can report its sign and produce hexadecimal text, decimal digit
 * buffers and round-trip strings.
 */
using System.Globalization;


namespace Valrador.Numerics
{
	public interface IFormattableNumber
	{

		int DefaultGeneralFormatPrecision { get; }

		int GetSign();

		string ToHexadecimalString(bool uppercase);

		NumberBuffer ToDecimalDigits(bool exponential, int precision);

        string ToRoundtripDigits(NumberFormatInfo info);


	}
}
