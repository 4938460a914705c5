/*
 * Wraps Newtonsoft.Json with two preset configurations and overloads that turn objects into JSON
 * strings, UTF-8 streams, gzip-compressed streams or byte arrays, and read them back. Each
 * overload taking a SerializationType builds a fresh serializer through GetJsonSerializer and
 * forwards to its twin taking a JsonSerializer, so the settings are decided in one place. Null
 * input, or an empty array or string, yields null, default(T) or no output instead of an
 * exception. Streams handed in are left open for the caller.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Converters;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;

namespace Dornetor.Json
{
	public static class JsonHelper
	{
		/// <summary>
		/// Both configurations drop null members and skip reference loops instead of throwing.
		/// Internal also writes a $type name whenever an object's runtime type differs from its
		/// declared type, so polymorphic members read back as their real types. External writes
		/// enums as names instead of numbers, and any other value gets only the shared settings.
		/// </summary>
		public static JsonSerializer GetJsonSerializer(SerializationType type)
		{
			JsonSerializer jsonSerializer = new JsonSerializer();
			jsonSerializer.ReferenceLoopHandling = ReferenceLoopHandling.Ignore;
			jsonSerializer.NullValueHandling = NullValueHandling.Ignore;

			switch (type)
			{
				case SerializationType.Internal:
					jsonSerializer.TypeNameHandling = TypeNameHandling.Auto;
					break;
				case SerializationType.External:
					jsonSerializer.Converters.Add(new StringEnumConverter());
					break;
			}

			return jsonSerializer;
		}

		/// <summary>
		/// Builds the same configuration as GetJsonSerializer in settings form; a change to either
		/// method must be made in both, or the two paths will serialize differently.
		/// </summary>
		public static JsonSerializerSettings GetJsonSerializerSettings(SerializationType type)
		{
			JsonSerializerSettings jsonSerializerSettings = new JsonSerializerSettings();
			jsonSerializerSettings.ReferenceLoopHandling = ReferenceLoopHandling.Ignore;
			jsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore;

			if (type == SerializationType.Internal)
				jsonSerializerSettings.TypeNameHandling = TypeNameHandling.Auto;
			else if (type == SerializationType.External)
				jsonSerializerSettings.Converters.Add(new StringEnumConverter());

			return jsonSerializerSettings;
		}

		public static string Serialize<T>(T obj, SerializationType serializationType)
		{
			return Serialize<T>(obj, GetJsonSerializer(serializationType));
		}

		/// <summary>
		/// Passing typeof(T) as the declared type matters under Internal: an object held as a base
		/// type T gets a $type property naming its real type. A null object returns null rather
		/// than the text null.
		/// </summary>
		public static string Serialize<T>(T obj, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return null;

			using (StringWriter stringWriter = new StringWriter())
			{
				jsonSerializer.Serialize(stringWriter, obj, typeof(T));
				return stringWriter.ToString();
			}
		}

		public static string Serialize(Object obj, Type type, SerializationType serializationType)
		{
			return Serialize(obj, type, GetJsonSerializer(serializationType));
		}

		public static string Serialize(Object obj, Type type, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return null;

			using (StringWriter stringWriter = new StringWriter())
			{
				jsonSerializer.Serialize(stringWriter, obj, type);
				return stringWriter.ToString();
			}
		}

		public static void SerializeToStream<T>(T obj, Stream stream, SerializationType serializationType)
		{
			SerializeToStream<T>(obj, stream, GetJsonSerializer(serializationType));
		}

		public static void SerializeToStream<T>(T obj, Stream stream, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return;

			// The writer leaves the stream open, so disposing it flushes but does not close the
			// caller's stream; 4096 is the writer's buffer size.
			using (StreamWriter streamWriter = new StreamWriter(stream, Encoding.UTF8, 4096, true))
			{
				jsonSerializer.Serialize(streamWriter, obj, typeof(T));
				streamWriter.Flush();
			}
		}

		public static MemoryStream SerializeToStream<T>(T obj, SerializationType serializationType)
		{
			return SerializeToStream<T>(obj, GetJsonSerializer(serializationType));
		}

		public static MemoryStream SerializeToStream<T>(T obj, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return null;

			MemoryStream memoryStream = new MemoryStream();
			SerializeToStream<T>(obj, memoryStream, jsonSerializer);
			// Rewound to 0 so the caller can read the JSON from the start; the caller owns the
			// returned stream and must dispose it.
			memoryStream.Position = 0;
			return memoryStream;
		}

		public static void SerializeAndGZipToStream<T>(T obj, Stream stream, SerializationType serializationType)
		{
			SerializeAndGZipToStream<T>(obj, stream, GetJsonSerializer(serializationType));
		}

		public static void SerializeAndGZipToStream<T>(T obj, Stream stream, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return;

			// The compressed data is completed only when gzipStream is disposed at the end of this
			// block, which writes the gzip trailer, because Flush alone does not finish the
			// archive. leaveOpen keeps the caller's stream usable afterwards.
			using (GZipStream gzipStream = new GZipStream(stream, CompressionMode.Compress, true))
			{
				SerializeToStream<T>(obj, gzipStream, jsonSerializer);
				gzipStream.Flush();
			}
		}

		public static MemoryStream SerializeAndGZipToStream<T>(T obj, SerializationType serializationType)
		{
			return SerializeAndGZipToStream<T>(obj, GetJsonSerializer(serializationType));
		}

		public static MemoryStream SerializeAndGZipToStream<T>(T obj, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return null;

			MemoryStream memoryStream = new MemoryStream();
			// When this returns, the gzip stream has already been disposed, so memoryStream holds
			// a complete archive before it is rewound.
			SerializeAndGZipToStream<T>(obj, memoryStream, jsonSerializer);
			memoryStream.Position = 0;
			return memoryStream;
		}

		public static byte[] SerializeAndGZipToBytes<T>(T obj, SerializationType serializationType)
		{
			return SerializeAndGZipToBytes<T>(obj, GetJsonSerializer(serializationType));
		}

		public static byte[] SerializeAndGZipToBytes<T>(T obj, JsonSerializer jsonSerializer)
		{
			if (obj == null)
				return null;

			// ToArray copies the whole buffer whatever the current position, and the using block
			// disposes the intermediate stream once the bytes are copied.
			using (MemoryStream memoryStream = SerializeAndGZipToStream<T>(obj, jsonSerializer))
			{
				return memoryStream == null ? null : memoryStream.ToArray();
			}
		}

		public static T Deserialize<T>(TextReader textReader, SerializationType serializationType)
		{
			return Deserialize<T>(textReader, GetJsonSerializer(serializationType));
		}

		public static T Deserialize<T>(TextReader textReader, JsonSerializer jsonSerializer)
		{
			if (textReader == null)
				return default(T);

			// Disposing the JsonTextReader also closes textReader, as its CloseInput setting
			// defaults to true; the Stream overloads shield the caller's stream by opening their
			// StreamReader with leaveOpen.
			using (JsonTextReader jsonReader = new JsonTextReader(textReader))
			{
				return jsonSerializer.Deserialize<T>(jsonReader);
			}
		}

		public static T Deserialize<T>(Stream stream, SerializationType serializationType)
		{
			return Deserialize<T>(stream, GetJsonSerializer(serializationType));
		}

		public static T Deserialize<T>(Stream stream, JsonSerializer jsonSerializer)
		{
			if (stream == null)
				return default(T);

			// Detects the encoding from a byte order mark, falling back to UTF-8, and leaves
			// stream open after reading.
			using (StreamReader streamReader = new StreamReader(stream, Encoding.UTF8, true, 4096, true))
			{
				return JsonHelper.Deserialize<T>(streamReader, jsonSerializer);
			}
		}

		public static T Deserialize<T>(byte[] bytes, SerializationType serializationType)
		{
			return Deserialize<T>(bytes, GetJsonSerializer(serializationType));
		}

		public static T Deserialize<T>(byte[] bytes, JsonSerializer jsonSerializer)
		{
			// An empty array is treated like null, so zero bytes give default(T) instead of a
			// parse error.
			if (bytes == null || bytes.Length == 0)
				return default(T);

			using (MemoryStream memoryStream = new MemoryStream(bytes))
			{
				return JsonHelper.Deserialize<T>(memoryStream, jsonSerializer);
			}
		}

		public static T Deserialize<T>(String json, SerializationType serializationType)
		{
			return Deserialize<T>(json, GetJsonSerializer(serializationType));
		}

		public static T Deserialize<T>(String json, JsonSerializer jsonSerializer)
		{
			if (String.IsNullOrEmpty(json))
				return default(T);

			using (StringReader stringReader = new StringReader(json))
			{
				return JsonHelper.Deserialize<T>(stringReader, jsonSerializer);
			}
		}

		public static Object Deserialize(TextReader textReader, Type type, SerializationType serializationType)
		{
			return Deserialize(textReader, type, GetJsonSerializer(serializationType));
		}

		public static Object Deserialize(TextReader textReader, Type type, JsonSerializer jsonSerializer)
		{
			if (textReader == null)
				return null;

			using (JsonTextReader jsonReader = new JsonTextReader(textReader))
			{
				return jsonSerializer.Deserialize(jsonReader, type);
			}
		}

		public static Object Deserialize(Stream stream, Type type, SerializationType serializationType)
		{
			return Deserialize(stream, type, GetJsonSerializer(serializationType));
		}

		public static Object Deserialize(Stream stream, Type type, JsonSerializer jsonSerializer)
		{
			if (stream == null)
				return null;

			using (StreamReader streamReader = new StreamReader(stream, Encoding.UTF8, true, 4096, true))
			{
				return JsonHelper.Deserialize(streamReader, type, jsonSerializer);
			}
		}

		public static Object Deserialize(byte[] bytes, Type type, SerializationType serializationType)
		{
			return Deserialize(bytes, type, GetJsonSerializer(serializationType));
		}

		public static Object Deserialize(byte[] bytes, Type type, JsonSerializer jsonSerializer)
		{
			if (bytes == null || bytes.Length == 0)
				return null;

			using (MemoryStream memoryStream = new MemoryStream(bytes))
			{
				return JsonHelper.Deserialize(memoryStream, type, jsonSerializer);
			}
		}

		public static Object Deserialize(String json, Type type, SerializationType serializationType)
		{
			return Deserialize(json, type, GetJsonSerializer(serializationType));
		}

		public static Object Deserialize(String json, Type type, JsonSerializer jsonSerializer)
		{
			if (String.IsNullOrEmpty(json))
				return null;

			using (StringReader stringReader = new StringReader(json))
			{
				return JsonHelper.Deserialize(stringReader, type, jsonSerializer);
			}
		}

		public static T DeserializeGZip<T>(Stream stream, SerializationType serializationType)
		{
			return DeserializeGZip<T>(stream, GetJsonSerializer(serializationType));
		}

		/// <summary>
		/// The stream must be positioned at the start of gzip data, such as the rewound output of
		/// SerializeAndGZipToStream; the data is decompressed straight into the JSON reader.
		/// </summary>
		public static T DeserializeGZip<T>(Stream stream, JsonSerializer jsonSerializer)
		{
			if (stream == null)
				return default(T);

			using (GZipStream gzipStream = new GZipStream(stream, CompressionMode.Decompress, true))
			{
				return JsonHelper.Deserialize<T>(gzipStream, jsonSerializer);
			}
		}

		public static T DeserializeGZip<T>(byte[] bytes, SerializationType serializationType)
		{
			return DeserializeGZip<T>(bytes, GetJsonSerializer(serializationType));
		}

		public static T DeserializeGZip<T>(byte[] bytes, JsonSerializer jsonSerializer)
		{
			if (bytes == null || bytes.Length == 0)
				return default(T);

			using (MemoryStream memoryStream = new MemoryStream(bytes))
			{
				return JsonHelper.DeserializeGZip<T>(memoryStream, jsonSerializer);
			}
		}

		/// <summary>
		/// Keeps the text before the first comma of the assembly's full name, its simple name,
		/// dropping version, culture and key token. A type Ns.Item in an assembly named Lib gives
		/// "Ns.Item, Lib", the form Newtonsoft reads from $type.
		/// </summary>
		public static string GetTypeForJson(Type type)
		{
			return type.FullName + ", " + type.Assembly.FullName.Split(',').First();
		}

		public static string GetTypeForJson<T>()
		{
			return GetTypeForJson(typeof(T));
		}

		/// <summary>
		/// Rewrites each "__type":"Name:#Namespace" marker into a $type marker; the regex needs no
		/// spaces around the colon. For "Outer.Inner:#Ns" the split gives Outer.Inner first and Ns
		/// last, so the lookup name is Ns.Outer+Inner, with + marking the nested type.
		/// </summary>
		public static String ConvertUnderscoreToDollarType(String json)
		{
			MatchCollection matches = Regex.Matches(json, "\"__type\":\"([a-zA-Z0-9:#.]*)\"");

			foreach (Match m in matches)
			{
				// Searches every assembly loaded at that moment and stops at the first that knows
				// the type; a marker whose type is in no loaded assembly is left unchanged.
				foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())
				{
					String[] ourSplit = m.Groups[1].Value.Split(':', '#');
					String typeName = ourSplit.Last() + "." + ourSplit.First().Replace(".", "+");
					Type type = assembly.GetType(typeName);
					if (type != null)
					{
						String newType = "\"$type\":\"" + GetTypeForJson(type) + "\"";
						// Replace swaps every occurrence of the matched text at once, so a
						// repeated marker is rewritten on its first match, and later identical
						// matches find nothing left to change.
						json = json.Replace(m.Value, newType);
						break;
					}
				}
			}

			return json;
		}

		#region IsValidJson

		/// <summary>
		/// Returns true when JToken.Parse accepts input as any JSON token, so a bare value such as
		/// 42 or true counts as valid, not only objects and arrays; a JsonReaderException gives
		/// false.
		/// </summary>
		public static bool IsValidJson(string input)
		{
			try
			{
				JToken.Parse(input);
				return true;
			}
			catch (JsonReaderException)
			{
				return false;
			}
		}

		#endregion
	}
}
