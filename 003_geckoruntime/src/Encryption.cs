/*
 * Provides symmetric helpers built on System.Security.Cryptography. Encrypt and Decrypt turn a
 * string into Base64 TripleDES ciphertext and back, using the key from GetSecretKey. They only
 * round-trip when both are called with the same useHashing flag. EncryptPassword returns an MD5
 * digest as hex text. XmlFile encrypts a file with DES into a .txt file beside it, or loads such a
 * file back into a DataSet.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.IO;
using System.Runtime.InteropServices;
using System.Data;
using System.Xml;

namespace gecko.runtime
{
    public class Encryption
    {
        /// <summary>
        /// Gets the secret key.
        /// </summary>
        /// <returns></returns>
        private static string GetSecretKey()
        {
			// Encrypt and Decrypt both take their key from here, so changing it makes earlier
			// ciphertext unreadable.
			string secretKey = "PLACEHOLDER_SECRET_KEY_1";

			return secretKey;
 
        } 

        /// <summary>
        /// Encrypts the specified string using TripleDES and returns the result
        /// as a Base64 encoded string.
        /// </summary>
        /// <param name="useHashing">Set this to true to also apply
        /// MD5 hashing to the key</param>
        /// <param name="toEncrypt">The string to encrypt</param>
        /// <returns></returns>
        public static string Encrypt(string toEncrypt, bool useHashing = false)        
        {            
            byte[] keyArray;            
            byte[] toEncryptArray = UTF8Encoding.UTF8.GetBytes(toEncrypt);            
            string key = GetSecretKey();            
            // With hashing, MD5 turns the key into 16 bytes, which is a valid TripleDES key
            // length. Without hashing, the key's UTF-8 bytes are used directly and must number 16
            // or 24, or setting Key throws.
            if (useHashing)            
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();                
                keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key));                
                hashmd5.Clear();
            }            
            else
            {                
                keyArray = UTF8Encoding.UTF8.GetBytes(key);
            }            

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();            
            tdes.Key = keyArray;            
            // ECB mode uses no IV. PKCS7 always adds padding, so the output is the input rounded
            // up to the next 8-byte block; for example, 5 bytes give 8 and 8 bytes give 16.
            tdes.Mode = CipherMode.ECB;            
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateEncryptor();            
            byte[] resultArray =cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);            
            tdes.Clear();            
            // Base64 of n bytes is 4·ceil(n/3) characters, so 8 bytes give 12 characters and 16
            // bytes give 24.
            return Convert.ToBase64String(resultArray, 0, resultArray.Length);        
        }

        /// <summary>
        /// DeCrypt.
        /// </summary>
        /// <param name="cipherString"></param>
        /// <param name="useHashing"></param>
        /// <returns></returns>
        public static string Decrypt(string cipherString, bool useHashing = false)
        {
            byte[] keyArray;
            // Input that is not valid Base64 throws FormatException. A wrong key or a mismatched
            // hashing flag usually fails in TransformFinalBlock with a padding
            // CryptographicException.
            byte[] toEncryptArray = Convert.FromBase64String(cipherString);
            string key = GetSecretKey();
            if (useHashing)
            {
                //if hashing was used get the hash code with regards to your key
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key));
                hashmd5.Clear();
            }
            else
            {
                //if hashing was not implemented get the byte code of the key
                keyArray = UTF8Encoding.UTF8.GetBytes(key);
            }

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            tdes.Key = keyArray;
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateDecryptor();
            byte[] resultArray = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
            tdes.Clear();
            // The bytes are decoded as UTF-8, mirroring the encoding used in Encrypt.
            return UTF8Encoding.UTF8.GetString(resultArray);
        }

        public static string EncryptPassword(string cleanString)
        {
            // UnicodeEncoding is UTF-16 little-endian, so "ab" is hashed as the four bytes 61 00
            // 62 00. The same text encoded as UTF-8 would give a different digest.
            var encoder = new UnicodeEncoding();
            var cleanBytes = encoder.GetBytes(cleanString);
            var hashBytes = ((HashAlgorithm)CryptoConfig.CreateFromName("MD5")).ComputeHash(cleanBytes);
            // BitConverter produces upper-case hex pairs joined by hyphens, which is 47 characters
            // for the 16-byte MD5 digest.
            string encodedString = BitConverter.ToString(hashBytes);
            return encodedString;
        }

        public class XmlFile
        {
            /// <summary>
            /// DES needs an 8-byte key and an 8-byte IV. This constant's ASCII bytes serve as both,
            /// so it must be exactly eight ASCII characters.
            /// </summary>
            private const string sSecretKey = "KEY_HERE";

            [DllImport("KERNEL32.DLL", EntryPoint = "RtlZeroMemory")]
            static extern bool ZeroMemory(IntPtr Destination, int Length);

            /// <summary>
            /// Save Xml-file encrypted
            /// </summary>
            /// <param name="fileNameSource">Xml-file</param>
            public static void Encrypt(string fileNameSource)
            {
                // The key is copied into a new string and pinned so that the garbage collector
                // cannot move it. That lets ZeroMemory overwrite the copy at a fixed address once
                // the work is done.
                string keyCopy = new string(sSecretKey.ToCharArray());
                GCHandle gch = GCHandle.Alloc(keyCopy, GCHandleType.Pinned);
                string f = Extract.FileNameWithoutExtension(fileNameSource);
                string p = Extract.FilePath(fileNameSource);

                // The encrypted output goes beside the source file, with the same base name and a
                // .txt extension, and replaces any existing file of that name.
                string fileNameEncrypted = System.IO.Path.Combine(p, f + ".txt");

                using (FileStream fsIn = new FileStream(fileNameSource, FileMode.Open, FileAccess.Read))
                {
                    using (FileStream fsOut = new FileStream(fileNameEncrypted, FileMode.Create, FileAccess.Write))
                    {
                        DESCryptoServiceProvider desCSP = new DESCryptoServiceProvider();
                        desCSP.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(keyCopy);
                        desCSP.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(keyCopy);
                        ICryptoTransform iCryptoTransform = desCSP.CreateEncryptor();
                        using (CryptoStream csEncryptor = new CryptoStream(fsOut, iCryptoTransform, CryptoStreamMode.Write))
                        {
                            // The whole source file is read into one buffer. Disposing the
                            // CryptoStream writes the final padded block.
                            byte[] sInputFileBytes = new byte[fsIn.Length];
                            fsIn.Read(sInputFileBytes, 0, sInputFileBytes.Length);
                            csEncryptor.Write(sInputFileBytes, 0, sInputFileBytes.Length);
                        }
                    }
                }

                string sOutput = System.IO.Path.Combine(p, "FileDecrypted.xml");
                DecryptToXml(fileNameEncrypted, sOutput, keyCopy);
                // The length is doubled because .NET strings hold two bytes per character.
                ZeroMemory(gch.AddrOfPinnedObject(), keyCopy.Length * 2);
                gch.Free();
            }

            /// <summary>
            /// Reverses the XmlFile encryption using the given key as both Key and IV, and writes
            /// the decrypted text to sOutputFilename.
            /// </summary>
            private static void DecryptToXml(string sInputFilename, string sOutputFilename, string sKey)
            {
                DESCryptoServiceProvider desCSP = new DESCryptoServiceProvider();
                desCSP.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey);
                desCSP.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(sKey);
                using (FileStream fsInput = new FileStream(sInputFilename, FileMode.Open, FileAccess.Read))
                {
                    ICryptoTransform iCryptoTransform = desCSP.CreateDecryptor();
                    using (CryptoStream cryptostream = new CryptoStream(fsInput, iCryptoTransform, CryptoStreamMode.Read))
                    {
                        using (StreamWriter sw = new StreamWriter(sOutputFilename))
                        {
                            sw.Write(new StreamReader(cryptostream).ReadToEnd());
                            sw.Flush();
                        }
                    }
                }

            }

            /// <summary>
            /// Tries to decrypt the xml-file.
            /// </summary>
            /// <param name="fileName">Name of the file.</param>
            /// <returns></returns>
            public static DataSet Decrypt(string fileName)
            {
                DESCryptoServiceProvider desCSP = new DESCryptoServiceProvider();
                desCSP.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(sSecretKey);
                desCSP.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(sSecretKey);
                DataSet ds;
                try
                {
                    using (FileStream fsInput = new FileStream(fileName, FileMode.Open, FileAccess.Read))
                    {
                       
                        ICryptoTransform iCryptoTransform = desCSP.CreateDecryptor();
                        CryptoStream cryptoStream = new CryptoStream(fsInput, iCryptoTransform, CryptoStreamMode.Read);
                        using (Stream sr = new StreamReader(cryptoStream).BaseStream)
                        {
                            ds = new DataSet();
                            ds.ReadXml(sr);                   
                        }
                    }
                }
                catch
                {
                    // Any failure, such as a missing file, a wrong key or content that is not XML,
                    // yields null instead of an exception.
                    ds = null;
                }
                

                return ds;
            }
        }

    }
}
