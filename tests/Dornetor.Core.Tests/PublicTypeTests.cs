/*
 * Checks that public type names map to internal types and back, and that each direction fails with
 * its own exception code when a name has no counterpart.
 */
using Dornetor.Exceptions;
using Dornetor.Types;

namespace Dornetor.Core.Tests
{
    public class PublicTypeTests
    {
        [Theory]
        [InlineData("integer", "int64", "integer")]
        [InlineData("scientific_number", "double", "scientific_number")]
        [InlineData("money", "money(USD)", "money")]
        [InlineData("unicode_characters", "text(250)", "unicode_characters")]
        [InlineData("unlimited_characters", "textsimple(max)", "unlimited_characters")]
        [InlineData("duration", "duration(seconds)", "duration")]
        public void BothDirections(string publicType, string internalType, string back)
        {
            // Each case maps the public name to an internal type, checks its string form, then
            // maps that type back, so the round trip must end on the name it started from.
            InternalType t = PublicType.ToInternalType(publicType);
            Assert.Equal(internalType, t.ToString());
            Assert.Equal(back, PublicType.FromInternalType(t));
        }

        [Fact]
        public void SharedAndUnknownNames()
        {
            // Several internal types can share one public name: int16 also comes back as integer,
            // although integer itself maps to int64.
            Assert.Equal("integer", PublicType.FromInternalType(new InternalType("int16")));
            Assert.Null(PublicType.ToInternalType(null));
            // Public names are matched with case, so "Integer" is rejected, and the exception
            // carries the rejected name in Data under DataTypeName.
            var ex = Assert.Throws<DornetorException>(() => PublicType.ToInternalType("Integer"));
            Assert.Equal(CommonExceptionCodes.InvalidPublicType, ex.Code);
            Assert.Equal("Integer", ex.Data["DataTypeName"]);
            // An internal type with no public name fails with a different code from an unknown
            // public name.
            ex = Assert.Throws<DornetorException>(() => PublicType.FromInternalType(new InternalType("binary")));
            Assert.Equal(CommonExceptionCodes.GenericContactDornetor, ex.Code);
        }
    }
}
