using System;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Linq;
using System.IO;

namespace brilevio.Licensing.Utilities
{
	static class InternalLicensingUtilities
	{
		/// <summary>
		/// The base 36 digit set to use:
		/// 48 to 57 = 0-9
		/// 65 to 90 = A-Z
		/// All others are invalid
		/// </summary>
		static string k_base36_digits = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

		/// <summary>
		/// Validate the license key matches the known pattern
		/// </summary>
		/// <param name="guid">the encrpt key</param>
		/// <param name="licenseKey">the value to decrypt</param>
		/// <returns>true if the license key is still valid</returns>
		internal static bool ValidateLicenseKey(Guid guid, string licenseKey)
		{
			string computedHash = ComputeHashForString(guid.ToString("D").ToUpper());
			var encoding = new RadixEncoding(k_base36_digits, EndianFormat.Little, false);

			//Setup AES Crypto
			SymmetricAlgorithm crypto = new AesCryptoServiceProvider();
			crypto.BlockSize = 128; //Set the block size to 128 bits
			crypto.Mode = CipherMode.CBC;
			crypto.Padding = PaddingMode.PKCS7;

			//Setup the key with the Guid
			byte[] guidBytes = guid.ToByteArray();
			crypto.Key = guidBytes;
			crypto.IV = guidBytes;
			
			//Encrypt the hash with the Guid to produce a dynamic key
			byte[] hashBytes = Encoding.ASCII.GetBytes(computedHash);
			byte[] dynamicKey = crypto.CreateEncryptor().TransformFinalBlock(hashBytes, 0, hashBytes.Length);

			//Use the encrypted hash as the real key and IV
			crypto.Key = dynamicKey;
			crypto.IV = dynamicKey;

			//The license must be decoded from base 36.
			licenseKey = licenseKey.Replace("-", "");
			byte[] licenseData = encoding.Decode(licenseKey);
			if (licenseData.Length > 16)
			{
				//Only the first 16 bytes are decrypted
				licenseData = licenseData.Take(16).ToArray();
			}

			try
			{
				//Decrypt the license
				byte[] keyBytes = crypto.CreateDecryptor().TransformFinalBlock(licenseData, 0, licenseData.Length);

				//Convert the encrypted key bytes into a string
				string decryptedKey = Encoding.ASCII.GetString(keyBytes);

				//the key must be only 4 to 8 uppercase letters or digits
				return Regex.IsMatch(decryptedKey, "^[A-Z0-9]{4,8}$");
			}
			catch
			{
				//If we threw an exception then the key did not decrypt well so it must not valid
			}
			return false;
		}

		private static string ComputeHashForString(string data)
		{
			Checksum crypto = new Checksum();
			var sb = new StringBuilder();
			using (var stream = GenerateStreamFromString(data))
			{
				foreach (byte b in crypto.ComputeHash(stream))
					sb.Append(b.ToString("x2").ToLower());
			}
			return sb.ToString();
		}

		private static Stream GenerateStreamFromString(string str)
		{
			var stream = new MemoryStream();
			var writer = new StreamWriter(stream);
			writer.Write(str);
			writer.Flush();
			stream.Position = 0;
			return stream;
		}
	}
}
