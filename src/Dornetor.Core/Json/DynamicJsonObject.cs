using System.Collections;
using System.Collections.Generic;
using System.Dynamic;
using System.IO;
using System.Linq;
using Dornetor.Exceptions;
using Newtonsoft.Json;

namespace Dornetor.Json {
		/// <summary>
		/// Wraps a string-keyed dictionary for dynamic member access; all IDictionary members
		/// delegate to it.
		/// </summary>
		public class DynamicJsonObject : DynamicObject, IDictionary<string, object> {
				public ICollection<string> Keys {
						get {
								return _Items.Keys;
						}
				}

				public ICollection<object> Values {
						get {
								return _Items.Values;
						}
				}

				public int Count {
						get {
								return _Items.Count;
						}
				}

				public bool IsReadOnly {
						get {
								return _Items.IsReadOnly;
						}
				}

				IDictionary<string, object> _Items;

				/// <summary>
				/// Initializes a new instance of the <see cref="DynamicJsonObject"/> class.
				/// </summary>
				public DynamicJsonObject() {
						_Items = new Dictionary<string, object>();
				}

				/// <summary>
				/// Inits with either Dictionary<string,object> or ExpandoObject
				/// </summary>
				/// <param name="dictionary">The dictionary with the data..</param>
				public DynamicJsonObject(IDictionary<string, object> dictionary) {
						// Keeps the given dictionary rather than copying it, so changes show
						// through both references; a null dictionary makes the interface members
						// throw.
						_Items = dictionary;
				}

				/// <summary>
				/// Convenience method that provides a string Indexer
				/// to the Dictionary
				/// </summary>
				/// <value>The <see cref="object"/>.</value>
				/// <param name="key">The key.</param>
				/// <returns>See description.</returns>
				public object this[string key] {
						get {
								object result;
								// Unlike the underlying dictionary, a missing key yields null
								// instead of throwing.
								if (_Items.TryGetValue(key, out result)) {
										return result;
								}
								else {
										return null;
								}
						}
						set {
								_Items[key] = value;
						}
				}

				#region DynamicObject Implementation

				/// <summary>
				/// Try to retrieve a member by name first instance properties
				/// followed by the collection entries.
				/// </summary>
				/// <param name="binder">The binder.</param>
				/// <param name="result">The result.</param>
				/// <returns>See description.</returns>
				public override bool TryGetMember(GetMemberBinder binder, out object result) {
						// first check the Properties

						if (_Items == null || !_Items.TryGetValue(binder.Name, out result)) {
								// Missing members read as null instead of raising a binder error,
								// so a typo in a member name silently gives null.
								result = null;
								return true;
						}

						// check if it's another dictionary and turn into DynamicJsonObject
						if (result is IDictionary<string, object> resultAsDictionary) {
								// Nested dictionaries are rewrapped on every access, so each read
								// returns a new wrapper over the same data.
								result = new DynamicJsonObject(resultAsDictionary);
								return true;
						}

						// Only ArrayList is converted; the List<object> produced by Convert passes
						// through unchanged.
						if (result is ArrayList resultlist && resultlist.Count > 0) {
								// Only the first element's type is checked; a mixed list whose
								// first item is a dictionary fails the cast on a later item.
								if (resultlist[0] is IDictionary<string, object>) {
										result = new List<object>(resultlist.Cast<IDictionary<string, object>>().Select((x) => { return new DynamicJsonObject(x); }));
								}
								else {
										result = new List<object>(resultlist.Cast<object>());
								}
						}

						return true;
				}
				#endregion

				/// <summary>
				/// Extract the ExpandoObject Properties and fields into
				/// a new List of Key value Pairs including properties.
				/// Useful for Dictionary interface access functions
				/// like GetEnumerator.
				/// </summary>
				/// <returns>See description.</returns>
				public List<KeyValuePair<string, object>> GetKeyValuePairs() {
						if (_Items == null) {
								return null;
						}

						var keyValList = new List<KeyValuePair<string, object>>();

						foreach (var key in _Items) {
								keyValList.Add(key);
						}

						return keyValList;
				}

				/// <summary>
				/// Serializes this(Expando) instance to a JSON string. Note this is an instance serializer that serializes all properties and fields
				/// as a self contained JSON string.
				/// </summary>
				/// <returns>See description.</returns>
				public string Serialize() {
						using (var sw = new StringWriter()) {
								new JsonSerializer() {
										// Null-valued entries are left out of the output, so
										// serializing and reading back loses keys whose value is
										// null.
										NullValueHandling = NullValueHandling.Ignore,
										ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
										TypeNameHandling = TypeNameHandling.None,
								}.Serialize(sw, _Items);

								return sw.ToString();
						}
				}

				/// <summary>
				/// Implicit conversion to a Dictionary object.
				/// </summary>
				/// <param name="obj">The obj.</param>
				/// <returns>See description.</returns>
				public static implicit operator Dictionary<string, object>(DynamicJsonObject obj) {
						// A round trip through JSON text, so nested values come back as Json.NET
						// types rather than the original objects, and null entries are kept.
						var json = JsonConvert.SerializeObject(obj);
						return JsonConvert.DeserializeObject<Dictionary<string, object>>(json);
				}

				/// <summary>
				/// Returns a non-dynamic <see cref="Dictionary{String, Object}"/>.
				/// </summary>
				/// <returns><see cref="Dictionary{String, Object}"/></returns>
				public Dictionary<string, object> ToDictionary() {
						// A shallow copy: nested objects are shared with this instance.
						return new Dictionary<string, object>(this);
				}

				/// <summary>
				/// Attempts to convert this dynamic object to a sepecific object type
				/// </summary>
				/// <typeparam name="T">The specific object to deserialize to</typeparam>
				public T ToKnownObject<T>() {
						// Properties that T lacks are dropped; missing ones keep T's defaults.
						var json = JsonConvert.SerializeObject(this);

						return JsonConvert.DeserializeObject<T>(json);
				}

				/// <summary>
				/// A fairly naitve converter of a JSON string to a dynamic / pseudo weakly typed object.
				/// </summary>
				/// <param name="str">The str.</param>
				/// <returns>See description.</returns>
				public static object FromString(string str) {
						// Null and empty input both give null rather than an error.
						if (string.IsNullOrEmpty(str)) {
								return null;
						}

						try {
								return Convert.JsonToObject(str);
						}
						catch (System.Exception e) {
								// Any failure, including the abort check, is wrapped with the
								// input text attached.
								throw new DornetorException("Error converting String to .Net object.", e) { { "String", str } };
						}
				}

				/// <summary>
				/// A fairly naitve converter of a JSON string to a dynamic / pseudo weakly typed object.
				/// </summary>
				/// <param name="model">.</param>
				/// <returns>See description.</returns>
				/// <typeparam name="T">.</typeparam>
				public static object FromModel<T>(T model) {
						return FromString(JsonConvert.SerializeObject(model));
				}

				public void Add(string key, object value) {
						_Items.Add(key, value);
				}

				public bool ContainsKey(string key) {
						return _Items.ContainsKey(key);
				}

				public bool Remove(string key) {
						return _Items.Remove(key);
				}

				public bool TryGetValue(string key, out object value) {
						return _Items.TryGetValue(key, out value);
				}

				public void Add(KeyValuePair<string, object> item) {
						_Items.Add(item);
				}

				public void Clear() {
						_Items.Clear();
				}

				public bool Contains(KeyValuePair<string, object> item) {
						return _Items.Contains(item);
				}

				public void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex) {
						_Items.CopyTo(array, arrayIndex);
				}

				public bool Remove(KeyValuePair<string, object> item) {
						return _Items.Remove(item);
				}

				public IEnumerator<KeyValuePair<string, object>> GetEnumerator() {
					return _Items.GetEnumerator();
				}

				IEnumerator IEnumerable.GetEnumerator() {
						return GetEnumerator();
				}
		}
}
