using Dornetor.Enums;

namespace Dornetor.Core.Tests
{
    public class ErrorCodesTests
    {
        [Fact]
        public void GetMessageReadsTheResourceOfTheCode()
        {
            Assert.Equal("Unknown error.", ErrorCodes.GetMessage(ErrorCodes.UnknownError));
        }
    }
}
