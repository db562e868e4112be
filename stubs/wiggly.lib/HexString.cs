// Stand-in for the wiggly.lib utility library (not to be had here): HexString, only what this project calls.
using System;
using System.Text;

namespace wiggly.lib
{
    /// <summary>
    /// Bytes held as hexadecimal text, two digits a byte ("0A1B"); text that is not whole pairs of
    /// hex digits throws FormatException.
    /// </summary>
    public class HexString
    {
        private readonly byte[] _value;

        public HexString(string text)
        {
            if (text == null) throw new ArgumentNullException("text");
            if (text.Length % 2 != 0) throw new FormatException("Hex text must have an even number of digits");
            _value = new byte[text.Length / 2];
            for (int i = 0; i < _value.Length; i++)
            {
                _value[i] = (byte)(Digit(text[2 * i]) * 16 + Digit(text[2 * i + 1]));
            }
        }

        public HexString(byte[] value)
        {
            if (value == null) throw new ArgumentNullException("value");
            _value = (byte[])value.Clone();
        }

        public byte[] Value
        {
            get { return (byte[])_value.Clone(); }
        }

        public override string ToString()
        {
            var sb = new StringBuilder(_value.Length * 2);
            foreach (byte b in _value)
            {
                sb.Append(b.ToString("X2"));
            }
            return sb.ToString();
        }

        private static int Digit(char c)
        {
            if (c >= '0' && c <= '9') return c - '0';
            if (c >= 'A' && c <= 'F') return c - 'A' + 10;
            if (c >= 'a' && c <= 'f') return c - 'a' + 10;
            throw new FormatException("Not a hex digit: " + c);
        }
    }
}
