/*
 * Tests JsonHelper and the Json.Convert and DynamicJsonObject readers built on Newtonsoft.Json. A
 * small polymorphic model, a Shape field holding a Circle plus an enum and an unset string, shows
 * what the Internal and External modes write and how much type information survives a round trip.
 * Further tests cover stream, byte and gzip variants, and reading one or several concatenated JSON
 * values into lists and dynamic objects. They also check that parse errors keep the offending text
 * in their Data.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using Dornetor.Exceptions;
using Dornetor.Json;
using Newtonsoft.Json;

namespace Dornetor.Core.Tests
{
    public class JsonTests
    {
        /// <summary>
        /// Shape is the declared field type and Circle the runtime one, so only a mode that writes
        /// type names can restore the Circle.
        /// </summary>
        public class Shape { public string Name; }
        public class Circle : Shape { public double Radius; }
        public class Drawing { public Shape Main; public SerializationType Kind; public string Note; }

        /// <summary>
        /// Note is left null to show whether null members are written.
        /// </summary>
        private static readonly Drawing Sample = new Drawing { Main = new Circle { Name = "c", Radius = 2 }, Kind = SerializationType.External };

        /// <summary>
        /// Internal writes $type metadata and the enum as its number, and omits null members.
        /// External writes no type names, writes the enum as its name and puts derived fields
        /// before inherited ones, so reading it back yields a plain Shape.
        /// </summary>
        [Fact]
        public void InternalKeepsTypesAndExternalWritesEnumNames()
        {
            string internalJson = JsonHelper.Serialize(Sample, SerializationType.Internal);
            Assert.Contains("\"$type\"", internalJson);
            Assert.Contains("\"Kind\":1", internalJson);
            Assert.DoesNotContain("Note", internalJson);
            var back = JsonHelper.Deserialize<Drawing>(internalJson, SerializationType.Internal);
            Assert.Equal(2, Assert.IsType<Circle>(back.Main).Radius);

            string externalJson = JsonHelper.Serialize(Sample, SerializationType.External);
            Assert.Equal("{\"Main\":{\"Radius\":2.0,\"Name\":\"c\"},\"Kind\":\"External\"}", externalJson);
            var external = (Drawing)JsonHelper.Deserialize(externalJson, typeof(Drawing), SerializationType.External);
            Assert.IsType<Shape>(external.Main);
            Assert.Equal(SerializationType.External, external.Kind);
        }

        /// <summary>
        /// SerializeToStream returns a stream whose bytes can be taken with ToArray, and the
        /// position is rewound before reading it. The gzip output starts with the standard two-byte
        /// gzip signature.
        /// </summary>
        [Fact]
        public void StreamsBytesAndGZipRoundTrip()
        {
            using (var stream = JsonHelper.SerializeToStream(Sample, SerializationType.Internal))
            {
                byte[] bytes = stream.ToArray();
                stream.Position = 0;
                Assert.IsType<Circle>(JsonHelper.Deserialize<Drawing>(stream, SerializationType.Internal).Main);
                Assert.Equal("c", JsonHelper.Deserialize<Drawing>(bytes, SerializationType.Internal).Main.Name);
            }

            byte[] zipped = JsonHelper.SerializeAndGZipToBytes(Sample, SerializationType.Internal);
            Assert.Equal(new byte[] { 0x1F, 0x8B }, zipped[..2]);
            Assert.IsType<Circle>(JsonHelper.DeserializeGZip<Drawing>(zipped, SerializationType.Internal).Main);
            using (var zippedStream = JsonHelper.SerializeAndGZipToStream(Sample, SerializationType.External))
            {
                zippedStream.Position = 0;
                Assert.Equal(SerializationType.External, JsonHelper.DeserializeGZip<Drawing>(zippedStream, SerializationType.External).Kind);
            }
        }

        /// <summary>
        /// Deserialization succeeds straight from the returned streams without rewinding, so
        /// callers need not reset Position.
        /// </summary>
        [Fact]
        public void ReturnedStreamsAreReadFromTheStart()
        {
            using (var stream = JsonHelper.SerializeToStream(Sample, SerializationType.External))
            {
                Assert.Equal(SerializationType.External, JsonHelper.Deserialize<Drawing>(stream, SerializationType.External).Kind);
            }
            using (var zippedStream = JsonHelper.SerializeAndGZipToStream(Sample, SerializationType.External))
            {
                Assert.Equal(SerializationType.External, JsonHelper.DeserializeGZip<Drawing>(zippedStream, SerializationType.External).Kind);
            }
        }

        /// <summary>
        /// A single value comes back as a DynamicJsonObject, with integers as long and arrays as
        /// List&lt;object&gt;. Several whitespace-separated values come back as a
        /// List&lt;object&gt;, and the callback runs twice for three values. A syntax error stays a
        /// JsonReaderException, with the input stored under the JSON key of Data.
        /// </summary>
        [Fact]
        public void JsonToObjectReadsOneOrSeveralValues()
        {
            var single = Assert.IsType<DynamicJsonObject>(Json.Convert.JsonToObject("{\"a\":1,\"b\":[true,\"x\",null]}"));
            Assert.Equal(1L, single["a"]);
            Assert.Equal(new List<object> { true, "x", null }, single["b"]);

            int checks = 0;
            var several = Assert.IsType<List<object>>(Json.Convert.JsonToObject("1 \"two\" {\"c\":3}", () => checks++));
            Assert.Equal(3, several.Count);
            Assert.Equal("two", several[1]);
            Assert.Equal(3L, ((DynamicJsonObject)several[2])["c"]);
            Assert.Equal(2, checks);

            var error = Assert.Throws<JsonReaderException>(() => Json.Convert.JsonToObject("[1,}"));
            Assert.Equal("[1,}", error.Data["JSON"]);
        }

        /// <summary>
        /// Dynamic member access walks nested objects and yields null for a missing member, and an
        /// empty string gives null. Malformed input is wrapped in a DornetorException that keeps
        /// the text under String and the JsonReaderException as inner exception.
        /// </summary>
        [Fact]
        public void DynamicJsonObjectGivesMembersAndWrapsErrors()
        {
            dynamic obj = DynamicJsonObject.FromString("{\"user\":{\"name\":\"Ann\",\"age\":30}}");
            Assert.Equal("Ann", (string)obj.user.name);
            Assert.Equal(30L, (long)obj.user.age);
            Assert.Null(obj.user.missing);
            Assert.Null(DynamicJsonObject.FromString(""));

            var error = Assert.Throws<DornetorException>(() => DynamicJsonObject.FromString("{\"a\":}"));
            Assert.Equal("{\"a\":}", error.Data["String"]);
            Assert.IsType<JsonReaderException>(error.InnerException);
        }
    }
}
