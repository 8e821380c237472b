/*
 * Converts data to Base64 text, optionally encrypting it with Rijndael first, and makes and checks
 * HMAC-SHA1 hashes that travel as encrypted, comma-separated lists of byte values. The key, IV and
 * hash key are fixed at construction, while EncryptData can be switched later.
 * CreateHashCodeString and ValidateHashCodeString are a pair: validation decrypts and parses the
 * list, then compares it with a freshly computed hash. Both sides must therefore share the same
 * keys and the same encryptData setting.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.IO;

namespace TeldeVan.WebServices.Common
{
    public class EncryptionRoutines
    {
        private byte[] symKey;
        private byte[] symIV;
        private byte[] hashKey;

        /// <summary>
        /// When false, the encrypt and decrypt methods only convert to and from Base64, and the
        /// keys are not used.
        /// </summary>
        private bool encryptData;

        public EncryptionRoutines(byte[] SymKey, byte[] SymIV, byte[] HashKey, bool encrypt)
        {
            symKey = SymKey;
            symIV = SymIV;
            hashKey = HashKey;

            encryptData = encrypt;
        }

        public bool EncryptData
        {
            get { return encryptData; }
            set { encryptData = value; }
        }

        public string EncryptSymString(string encString)
        {
            // UTF-16 little-endian, two bytes per character; DecryptSymToString decodes with the
            // same encoding.
            UnicodeEncoding e = new UnicodeEncoding();
            byte[] u = e.GetBytes(encString);

            return EncryptSymArray(u);
        }

        public string EncryptSymArray(byte[] toEncrypt)
        {
            if(encryptData)
            {
                RijndaelManaged rm = new RijndaelManaged(); 
                ICryptoTransform e = rm.CreateEncryptor(symKey, symIV);
                MemoryStream m = new MemoryStream();
                CryptoStream c = new CryptoStream(m, e, CryptoStreamMode.Write);
                c.Write(toEncrypt, 0, toEncrypt.Length);
                // Writes the final padded block; without it the last partial block would be
                // missing from m.
                c.FlushFinalBlock();
                byte[] u = m.ToArray();
                return Convert.ToBase64String(u);
            }
            else
            {
                return Convert.ToBase64String(toEncrypt);
            }
        }

        public string DecryptSymToString(string dString)
        {
            byte[] b = DecryptSymToArray(dString);
            UnicodeEncoding e = new UnicodeEncoding();
            string u = e.GetString(b);
            // The decrypted buffer has the ciphertext's length, so padding space comes back as
            // zero bytes. For example, "Hello" is 10 bytes, which encrypts to 16, so 6 zero bytes
            // (3 NUL characters) are trimmed here. Only trailing NULs are removed.
            if (u.Contains("\0"))
            {
                int j = u.Length;
                while (j > 0 && u[j - 1] == 0)
                {
                    j--;
                }
                u = u.Remove(j);
            }
            return u;
        }

        /// <summary>
        /// sz sets the output length, whatever the plaintext length is, and a single Read fills it.
        /// </summary>
        public byte[] DecryptSymToArray(string dString, int sz)
        {
            byte[] u = Convert.FromBase64String(dString);
            if (encryptData)
            {
                RijndaelManaged rm = new RijndaelManaged(); 
                rm.Key = symKey;
                rm.IV = symIV;
                ICryptoTransform e = rm.CreateDecryptor(symKey, symIV);
                MemoryStream m = new MemoryStream(u);
                CryptoStream c = new CryptoStream(m, e, CryptoStreamMode.Read);
                byte[] t = new byte[sz];
                c.Read(t, 0, t.Length);
                return t;
            }
            else
            {
                return u;
            }
        }

        public byte[] DecryptSymToArray(string dString)
        {
            byte[] u = Convert.FromBase64String(dString);
            if (encryptData)
            {
                RijndaelManaged rm = new RijndaelManaged(); 
                rm.Key = symKey;
                rm.IV = symIV;
                ICryptoTransform e = rm.CreateDecryptor(symKey, symIV);
                MemoryStream m = new MemoryStream(u);
                CryptoStream c = new CryptoStream(m, e, CryptoStreamMode.Read);
                // The ciphertext length is at least the plaintext length, so the plaintext fits
                // and the unused tail stays zero.
                byte[] t = new byte[u.Length];
                c.Read(t, 0, t.Length);
                return t;
            }
            else
            {
                return u;
            }
        }

        public byte[] CreateHashCodeArray(string stringToHash)
        {
            // ASCII encoding turns non-ASCII characters into '?' before hashing.
            ASCIIEncoding e = new ASCIIEncoding();
            byte[] u = e.GetBytes(stringToHash);

            // HMAC-SHA1 yields 20 bytes.
            HMACSHA1 h = new HMACSHA1(hashKey);
            byte[] hcode = h.ComputeHash(u);

            return hcode;
        }

        public string CreateHashCodeString(string stringToHash, out int hashLen)
        {
            byte[] hcode = CreateHashCodeArray(stringToHash);
            hashLen = hcode.Length;
            // Bytes are written as decimals joined by commas, e.g. {7, 200, 0} gives "7,200,0";
            // the result is then encrypted like any other string.
            string hstring = "";
            for(int i=0; i < hcode.Length; i++)
            {
                hstring = hstring + hcode[i].ToString();
                if(i < hcode.Length-1)
                {
                    hstring = hstring + ",";
                }
            }
            return EncryptSymString(hstring);
        }

        public bool ValidateHashCodeString(string encHashString, int hashLen, string stringToValidate)
        {
            bool result = true;
            string decHashString = DecryptSymToString(encHashString);
            char[] delimiters = new char[] { ',' };
            string[] hashValues = decHashString.Split(delimiters);

            // This rejects counts that would index past the parsed values. A hashLen of 0 passes
            // here, but then fails the length check against the 20-byte hash. Convert.ToByte
            // throws on text that is not a number from 0 to 255.
            if (hashLen < 0 || hashLen > hashValues.Length)
            {
                return false;
            }

            byte[] testCode = new byte[hashLen];
            for (int i=0; i < hashLen; i++)
            {
                testCode[i] = Convert.ToByte(hashValues[i]);
            }

            byte[] ourCode = CreateHashCodeArray(stringToValidate);
            if(ourCode.Length != testCode.Length)
            {
                result = false;
            }
            else
            {
                // OR-ing the XOR of each byte pair gathers every differing bit, so all bytes are
                // compared before the result is decided.
                int diff = 0;
                for (int i=0; i < ourCode.Length; i++)
                {
                    diff |= ourCode[i] ^ testCode[i];
                }
                if(diff != 0)
                {
                    result = false;
                }
            }

            return result;
        }

    }
}
