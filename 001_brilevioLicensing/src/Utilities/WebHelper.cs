using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using brilevio.Licensing.TimeHandling;
using brilevio.Licensing.WebServiceClient;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace brilevio.Licensing.Utilities
{
	/// <summary>
	/// Various web helper methods.
	/// </summary>
	internal static class WebHelper
	{
		/// <summary>
		/// Performs a POST with properly encrypted content to the given URL, adding the ProductId to the content.
		/// </summary>
		/// <param name="client">The HttpClient service.</param>
		/// <param name="uri">The destination URL.</param>
		/// <param name="productId">The product id to post.</param>
		/// <param name="data">The data to be encrypted and posted.</param>
		/// <param name="rsaProvider">The RSA encryption provider used to encrypt the data.</param>
		/// <returns>
		/// The response, from the server, decrypted with the key and iv contained in the response.
		/// </returns>
		/// <exception cref="ServerReachedWithNonSuccessErrorCodeException">
		/// Thrown if the return status is not a successful status code.
		/// </exception>
		internal static async Task<string> PostEncryptedAsync(
			this HttpClient client, 
			Uri uri, 
			Guid productId, 
			Dictionary<string, object> data,
			RSACryptoServiceProvider rsaProvider)
		{
			var encryptedJson = CreateEncryptedJsonContent(productId, data, rsaProvider);
			var key = encryptedJson.Item1;
			var iv = encryptedJson.Item2;
			var content = encryptedJson.Item3;
			var response = await client.PostAsync(uri, content).ConfigureAwait(false);
			if (!response.IsSuccessStatusCode)
			{
				throw new ServerReachedWithNonSuccessErrorCodeException("Unsuccessful call to server");
			}
			var responseContent = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
			return DecryptResponse(responseContent, key, iv);
		}

		/// <summary>
		/// Performs a simple GET request to the given URL.
		/// </summary>
		/// <param name="client">The HttpClient service</param>
		/// <param name="uri">The destination URL</param>
		/// <returns>The text body of the request</returns>
		/// <exception cref="ServerReachedWithNonSuccessErrorCodeException">
		/// Thrown when the web server responded with an error code
		/// </exception>
		internal static async Task<string> GetDataAsync(this HttpClient client, Uri uri)
		{
			var response = await client.GetAsync(uri).ConfigureAwait(false);
			if (!response.IsSuccessStatusCode)
			{
				throw new ServerReachedWithNonSuccessErrorCodeException("Unsuccessful call to server");
			}

			return await response.Content.ReadAsStringAsync().ConfigureAwait(false);
		}

		internal static readonly JsonSerializerSettings JsonSettings = new JsonSerializerSettings
		{
			NullValueHandling = NullValueHandling.Ignore,
			Formatting = Formatting.None
		};

		/// <summary>
		/// Creates an encrypted json content that is intended to be posted directly to the web URL.
		/// The call is expected to return a response that was encrypted using the key and iv specified.
		/// </summary>
		/// <param name="productId">The product id to use in the post.</param>
		/// <param name="data">The data being sent to the server to be encrypted.</param>
		/// <param name="rsaProvider">The RSA encryption provider used to encrypt the data.</param>
		/// <returns>
		/// The encrypted key used for the symmetric encryption,
		/// the iv used for the encryption, as well as the
		/// HttpContent to post directly to the server holding the properly encrypted data.
		/// </returns>
		private static Tuple<byte[], byte[], HttpContent> CreateEncryptedJsonContent(
			Guid productId,
			Dictionary<string, object> data,
			RSACryptoServiceProvider rsaProvider)
		{
			var enc1 = new Dictionary<string, object>
			{
				{"key", productId},//not encrypted							
			};

			var dec1 = SerializeDictionary(data);

			var enc2 = EncryptString(dec1, rsaProvider);

			var key = enc2.Item1;
			var iv = enc2.Item2;
			var value = enc2.Item3;
			enc1.Add("data", value);
			var json = SerializeDictionary(enc1);

			return Tuple.Create(key, iv, (HttpContent)new StringContent(
				json,
				Encoding.UTF8,
				"application/json"));
		}

		/// <summary>
		/// Encrypts the string with a freshly generated AES key and iv, the key itself being encrypted with RSA.
		/// </summary>
		/// <param name="value">The string to encrypt.</param>
		/// <param name="rsaProvider">The RSA encryption provider used to encrypt the AES key.</param>
		/// <returns>
		/// The AES key, the iv, and the base 64 encoded payload of encrypted key, iv and encrypted data.
		/// </returns>
		private static Tuple<byte[], byte[], string> EncryptString(string value, RSACryptoServiceProvider rsaProvider)
		{
			var aes = new AesManaged();
			aes.BlockSize = 128;
			aes.KeySize = 128;
			aes.Mode = CipherMode.CBC;
			aes.Padding = PaddingMode.PKCS7;
			aes.GenerateKey();
			aes.GenerateIV();
			var encryptor = aes.CreateEncryptor();

			var encryptedKey = rsaProvider.Encrypt(aes.Key, false);
			var valueBytes = Encoding.ASCII.GetBytes(value);
			var encryptedValue = encryptor.TransformFinalBlock(valueBytes, 0, valueBytes.Length);

			var payload = ConcatWithPadding(ConcatWithPadding(encryptedKey, aes.IV, '\0'), encryptedValue, '\0');

			return Tuple.Create(aes.Key, aes.IV, Convert.ToBase64String(payload.ToArray()));
		}

		/// <summary>
		/// Joins two byte arrays with a single padding byte between them.
		/// </summary>
		private static byte[] ConcatWithPadding(byte[] data, byte[] toConcat, char padding_char = '\0')
		{
			return data
				.Concat(new byte[] { Convert.ToByte(padding_char) })
				.Concat(toConcat)
				.ToArray();
		}

		/// <summary>
		/// Decrypts a base 64 encoded server response with the given key and iv.
		/// </summary>
		/// <returns>The decrypted text, or null if decryption failed.</returns>
		private static string DecryptResponse(string response, byte[] key, byte[] iv)
		{
			var decryptor = new AesManaged
			{
				BlockSize = 128,
				KeySize = 128,
				Mode = CipherMode.CBC,
				Padding = PaddingMode.PKCS7,
				Key = key,
				IV = iv
			}.CreateDecryptor();

			var responseBytes = Convert.FromBase64String(response);
			try
			{
				var decrypted = decryptor.TransformFinalBlock(responseBytes, 0, responseBytes.Length);
				return Encoding.ASCII.GetString(decrypted);
			}
			catch
			{
			}
			return null;
		}

		private static string SerializeDictionary(Dictionary<string, object> data)
		{
			return JsonConvert.SerializeObject(data, JsonSettings);
		}

		internal static readonly JsonSerializerSettings JsonSettingsFullLicense = new JsonSerializerSettings
		{
			Formatting = Formatting.None,
			NullValueHandling = NullValueHandling.Ignore,
			ContractResolver = new DefaultContractResolver
			{
				NamingStrategy = new SnakeCaseNamingStrategy
				{
					ProcessDictionaryKeys = true
				}
			},
			Converters = new List<JsonConverter>
			{
				new UtcDateTimeConverter(),
				new TimeSpanConverter(),
				new TimeSpanNullableConverter(),
			}
		};

		internal class UtcDateTimeConverter : JsonConverter<UtcDateTime>
		{
			public override UtcDateTime ReadJson(
				JsonReader reader,
				Type objectType,
				UtcDateTime existingValue,
				bool hasExistingValue,
				JsonSerializer serializer)
			{
				return LicensingWebService.GetDate(reader.Value.ToString());
			}

			public override void WriteJson(JsonWriter writer, UtcDateTime value, JsonSerializer serializer)
			{
				writer.WriteValue(LicensingWebService.ToDateString(value));
			}
		}

		internal class TimeSpanConverter : JsonConverter<TimeSpan>
		{
			private double? GetDoubleValue(object obj)
			{
				switch (obj)
				{
					case float f: return f;
					case double d: return d;
					case int i: return i;
					case long l: return l;
					default: return null;
				}
			}

			public override TimeSpan ReadJson(JsonReader reader, Type objectType, TimeSpan existingValue, bool hasExistingValue, JsonSerializer serializer)
			{
				if (reader.TokenType == JsonToken.Float || reader.TokenType == JsonToken.Integer)
				{
					var num = GetDoubleValue(reader.Value);

					if (num != null)
						return TimeSpan.FromSeconds(num.Value);
				}
				return new TimeSpan();
			}

			public override void WriteJson(JsonWriter writer, TimeSpan value, JsonSerializer serializer)
			{
				writer.WriteValue(value.TotalSeconds);
			}
		}

		internal class TimeSpanNullableConverter : JsonConverter<Nullable<TimeSpan>>
		{
			static readonly TimeSpanConverter innerConverter = new TimeSpanConverter();
			public override Nullable<TimeSpan> ReadJson(
				JsonReader reader,
				Type objectType,
				Nullable<TimeSpan> existingValue,
				bool hasExistingValue,
				JsonSerializer serializer)
			{
				if (reader.TokenType == JsonToken.Null)
				{
					return null;
				}
				else
				{
					return innerConverter.ReadJson(reader, typeof(TimeSpan), default(TimeSpan), hasExistingValue, serializer);
				}
			}

			public override void WriteJson(JsonWriter writer, Nullable<TimeSpan> value, JsonSerializer serializer)
			{
				if (value != null)
				{
					innerConverter.WriteJson(writer, value.Value, serializer);
				}
				else
				{
					writer.WriteNull();
				}
			}
		}

	}
}
