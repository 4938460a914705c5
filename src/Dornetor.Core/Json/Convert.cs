using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
namespace Dornetor.Json {
		/// <summary>
		/// Provides a set of static methods for converting .NET types to and from the corresponding JSON types.
		/// </summary>
		public static class Convert {
				/// <summary>
				/// Converts a json string into the equivalent object
				/// </summary>
				/// <param name="textReader">The textReader with the Json.</param>
				/// <param name="checkAbort">An optional action invoked after each additional top-level item.</param>
				/// <returns>See description.</returns>
				public static object JsonToObject(TextReader textReader, Action checkAbort = null) {
						// SupportMultipleContent lets several top-level JSON values follow one
						// another in the same text; MaxDepth 128 makes nesting deeper than that
						// fail with a reader exception instead of recursing further.
						using (var jsonReader = new JsonTextReader(textReader) { SupportMultipleContent = true, MaxDepth = 128 }) {
								// Moves onto the first token, since JsonToObject(JsonTextReader)
								// reads whatever token is current.
								jsonReader.Read();

								var firstObject = JsonToObject(jsonReader);

								// One top-level value returns that value itself; two or more are
								// wrapped in a list, so callers cannot tell a single array apart
								// from several concatenated values.
								if (!jsonReader.Read()) {
										return firstObject;
								}
								else {
										var items = new List<object>() { firstObject };

										do {
												items.Add(JsonToObject(jsonReader));

												// Runs only from the second item on, so a
												// single-value document never calls checkAbort;
												// whatever it throws propagates and stops the read.
												checkAbort?.Invoke();
										}
										while (jsonReader.Read());

										return items;
								}
						}
				}

				/// <summary>
				/// Converts a json string into the equivalent object
				/// </summary>
				/// <param name="json">The json string.</param>
				/// <param name="checkAbort">An optional action invoked after each additional top-level item.</param>
				/// <returns>See description.</returns>
				public static object JsonToObject(string json, Action checkAbort = null) {
						using (var reader = new StringReader(json)) {
								try {
										return JsonToObject(reader, checkAbort);
								}
								catch (JsonReaderException ex) {
										// Attaches the full input to the exception so the failing
										// text travels with it; the original stack is kept by the
										// bare rethrow.
										ex.Data["JSON"] = json;
										throw;
								}
						}
				}

				/// <summary>
				/// Converts the JSON document contained in a <see cref="JsonTextReader"/> to a .NET object.
				/// </summary>
				/// <param name="jsonReader">The textreader.</param>
				/// <returns>See description.</returns>
				public static object JsonToObject(JsonTextReader jsonReader) {
						switch (jsonReader.TokenType) {
								case JsonToken.StartArray:
										return JsonToArray(jsonReader);

								case JsonToken.StartObject:
										return new DynamicJsonObject(JsonToDictionary(jsonReader));

								// A comment before a value is skipped; if the input ends after it,
								// the result is null.
								case JsonToken.Comment:
										if (!jsonReader.Read()) {
												return null;
										}
										return JsonToObject(jsonReader);

								default:
										// Scalars return the reader's own value (string, long,
										// double, bool, DateTime or null, per the reader's
										// settings).
										return jsonReader.Value;
						}
				}

				/// <summary>
				/// Expects the reader on StartArray and leaves it on the matching EndArray;
				/// truncated input returns the items read so far.
				/// </summary>
				private static List<object> JsonToArray(JsonTextReader jsonReader) {
						var list = new List<object>();
						while (jsonReader.Read()) {
								switch (jsonReader.TokenType) {
										case JsonToken.Comment:
												break;

										case JsonToken.EndArray:
												return list;

										default:
												list.Add(JsonToObject(jsonReader));
												break;
								}
						}

						return list;
				}

				private static Dictionary<string, object> JsonToDictionary(JsonTextReader jsonReader) {
						var jsonObject = new Dictionary<string, object>();
						string propertyName = null;
						while (jsonReader.Read()) {
								switch (jsonReader.TokenType) {
										case JsonToken.PropertyName:
												// Remembered until the next property name, so each
												// value is stored under the last name seen.
												propertyName = jsonReader.Value?.ToString();
												break;
										case JsonToken.Comment:
												break;
										case JsonToken.EndObject:
												return jsonObject;
										default:
												if (propertyName != null) {
														// A repeated key overwrites the earlier value rather
														// than throwing.
														jsonObject[propertyName] = JsonToObject(jsonReader);
												}
												else {
														System.Console.WriteLine("?");
												}
												break;
								}
						}

						return jsonObject;
				}
		}
}
