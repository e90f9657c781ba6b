using System;
using System.IO;
using System.Security.Cryptography;
using System.Xml.Serialization;

namespace TextLink_V3.Model
{
	public static class KeyedHashExtension
	{
		// Keyed hash T of the object's XML serialization, as text: any change of the saved data changes it.
		public static string GetKeyedHash<T>(this object value, byte[] key) where T : KeyedHashAlgorithm, new()
		{
			using (var stream = new MemoryStream())
			using (var hash = new T())
			{
				new XmlSerializer(value.GetType()).Serialize(stream, value);
				hash.Key = key;
				return Convert.ToBase64String(hash.ComputeHash(stream.ToArray()));
			}
		}
	}
}
