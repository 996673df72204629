using System;
using System.IO;
using System.Security.Cryptography;

namespace IntegraitonR3.Cryptography
{
	/// <summary>
	/// Класс с расширением для AES алгоритмов щифрования/дешифрования
	/// </summary>
	public static class AesExtensions
	{
		/// <summary>
		/// Метод расширения. Расшифроввыает массив байтов в строку
		/// </summary>
		/// <param name="cipherText">Инициализированный массив байтов AES</param>
		/// <param name="key">Ключ</param>
		/// <param name="IV">Вектор инициализации</param>
		/// <returns></returns>
		public static string DecryptStringFromBytesAes(this byte[] cipherText, byte[] key, byte[] IV)
		{
			if (cipherText == null || cipherText.Length == 0)
				throw new ArgumentNullException(nameof(cipherText));
			if (key == null || key.Length == 0)
				throw new ArgumentNullException(nameof(key));
			if (IV == null || IV.Length == 0)
				throw new ArgumentNullException(nameof(IV));

			string plaintext = null;

			using (Aes aesAlg = Aes.Create())
			{
				aesAlg.Key = key;
				aesAlg.IV = IV;

				ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);

				using (MemoryStream msDecrypt = new MemoryStream(cipherText))
				{
					using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
					{
						using (StreamReader srDecrypt = new StreamReader(csDecrypt))
						{
							plaintext = srDecrypt.ReadToEnd();
						}
					}
				}
			}

			return plaintext;
		}
	}
}
