/*
 * Checks the error-code helpers: message lookup by code, with the unknown-error message as the
 * fallback; name lookup, which reaches constants declared in nested classes; and two
 * IsUnknownError checks that sort the same codes differently.
 */
using Dornetor.Enums;

namespace Dornetor.Core.Tests
{
    public class ErrorCodesTests
    {
        [Fact]
        public void GetMessageReadsTheResourceOfTheCode()
        {
            Assert.Equal("Unknown error.", ErrorCodes.GetMessage(ErrorCodes.UnknownError));
            Assert.Equal("Not found.", ErrorCodes.GetMessage(ErrorCodes.NotFound));
            // 3 has no constant and no resource: the message of UnknownError stands in.
            Assert.Equal("Unknown error.", ErrorCodes.GetMessage(3));
        }

        [Fact]
        public void GetEnumNameByCodeFindsNestedConstants()
        {
            Assert.Equal("AccessTokenExpired", ErrorCodes.GetEnumNameByCode(ErrorCodes.API.Authorization.AccessTokenExpired));
            Assert.Equal("ToBoolean", ErrorCodes.GetEnumNameByCode(ErrorCodes.Convert.ToBoolean));
            // An undefined code gets no name at all, so the name lookup returns null instead of
            // falling back the way the message lookup does.
            Assert.Null(ErrorCodes.GetEnumNameByCode(3));
        }

        [Fact]
        public void IsUnknownErrorGoesByNameOutsideTheFormulaRange()
        {
            Assert.True(ErrorCodes.IsUnknownError(ErrorCodes.UnexpectedSituation));
            Assert.True(ErrorCodes.IsUnknownError(ErrorCodes.WorkerInternalTasks.UnknownError));
            Assert.True(ErrorCodes.IsUnknownError(ErrorCodes.Connector.UnknownConnectorException));
            Assert.False(ErrorCodes.IsUnknownError(ErrorCodes.Formula.UnknownFormula));
            Assert.False(ErrorCodes.IsUnknownError(ErrorCodes.NotFound));

            // The data-hook check counts the formula's unknown code as unknown, where the general
            // check above does not, and it also counts any undefined code, such as 3, as unknown.
            Assert.True(ErrorCodes.DataHook.IsUnknownError(ErrorCodes.Formula.UnknownFormula));
            Assert.True(ErrorCodes.DataHook.IsUnknownError(3));
            Assert.False(ErrorCodes.DataHook.IsUnknownError(ErrorCodes.DataHook.QuotaReached));
        }
    }
}
