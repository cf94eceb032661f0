namespace EncodingOperation
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Text;

    /// <summary>
    /// The Japanese text encodings a file is read and written in; AutoDetect asks the loader to
    /// work the encoding out from the bytes.
    /// </summary>
    public enum EncodingJP
    {
        AutoDetect,
        SJIS,
        EUC,
        JIS,
        UTF8,
        UTF8N,
        UTF16LE,
        UTF16BE,
    }

    public static class TextFileEncoding
    {
        /// <summary>
        /// Reads a text file. When encoding is AutoDetect it is set to the encoding found, so the
        /// text can be saved back in it.
        /// </summary>
        /// <param name="catchError">true: a read error is caught and reported through readFail
        /// instead of being thrown.</param>
        public static string LoadFromFile(string path, ref EncodingJP encoding, bool catchError, out bool readFail)
        {
            byte[] bytes;
            readFail = false;
            try
            {
                bytes = File.ReadAllBytes(path);
            }
            catch (Exception) when (catchError)
            {
                readFail = true;
                return "";
            }
            if (encoding == EncodingJP.AutoDetect)
            {
                encoding = Detect(bytes);
            }
            Encoding enc = GetEncoding(encoding);
            int start = PreambleLength(bytes, enc);
            return enc.GetString(bytes, start, bytes.Length - start);
        }

        /// <summary>
        /// Writes the text in the given encoding, with its byte order mark where it has one.
        /// Returns false when the file can't be written.
        /// </summary>
        public static bool SaveToFile(string path, string text, EncodingJP encoding)
        {
            Encoding enc = GetEncoding(encoding);
            try
            {
                File.WriteAllBytes(path, enc.GetPreamble().Concat(enc.GetBytes(text)).ToArray());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        static EncodingJP Detect(byte[] b)
        {
            foreach (EncodingJP withBom in new[] { EncodingJP.UTF8, EncodingJP.UTF16LE, EncodingJP.UTF16BE })
            {
                if (PreambleLength(b, GetEncoding(withBom)) > 0) return withBom;
            }
            // ISO-2022-JP switches character sets with ESC $ and ESC ( sequences.
            for (int i = 0; i + 1 < b.Length; i++)
            {
                if (b[i] == 0x1B && (b[i + 1] == '$' || b[i + 1] == '(')) return EncodingJP.JIS;
            }
            try
            {
                new UTF8Encoding(false, true).GetString(b);
                return EncodingJP.UTF8N;
            }
            catch (ArgumentException)
            {
            }
            return IsEuc(b) ? EncodingJP.EUC : EncodingJP.SJIS;
        }

        /// <summary>The length of the encoding's byte order mark when the bytes begin with it, else 0.</summary>
        static int PreambleLength(byte[] bytes, Encoding enc)
        {
            byte[] preamble = enc.GetPreamble();
            return preamble.Length > 0 && bytes.Take(preamble.Length).SequenceEqual(preamble) ? preamble.Length : 0;
        }

        /// <summary>
        /// True when every byte above ASCII stands in an EUC-JP pair of 0xA1-0xFE bytes, or after
        /// 0x8E (half-width kana, one byte) or 0x8F (JIS X 0212, two bytes).
        /// </summary>
        static bool IsEuc(byte[] b)
        {
            for (int i = 0; i < b.Length; i++)
            {
                if (b[i] < 0x80) continue;
                if (b[i] == 0xFF || (b[i] < 0xA1 && b[i] != 0x8E && b[i] != 0x8F)) return false;
                for (int trail = b[i] == 0x8F ? 2 : 1; trail > 0; trail--)
                {
                    if (++i >= b.Length || b[i] < 0xA1 || b[i] == 0xFF) return false;
                }
            }
            return true;
        }

        static Encoding GetEncoding(EncodingJP encoding)
        {
            switch (encoding)
            {
                case EncodingJP.SJIS: return Encoding.GetEncoding(932);
                case EncodingJP.EUC: return Encoding.GetEncoding("euc-jp");
                case EncodingJP.JIS: return Encoding.GetEncoding("iso-2022-jp");
                case EncodingJP.UTF8: return new UTF8Encoding(true);
                case EncodingJP.UTF16LE: return new UnicodeEncoding(false, true);
                case EncodingJP.UTF16BE: return new UnicodeEncoding(true, true);
                default: return new UTF8Encoding(false); // UTF8N: UTF-8 without a byte order mark
            }
        }
    }
}
