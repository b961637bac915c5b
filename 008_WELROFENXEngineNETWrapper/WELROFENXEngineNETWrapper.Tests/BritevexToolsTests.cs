/*
 * Checks that GetAdditionalResource, given text that is not a valid request, still returns JSON:
 * ResultType FAIL, a first error with code "-1", and an empty ResultList.
 */
using Newtonsoft.Json.Linq;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class BritevexToolsTests
    {
        [Fact]
        public void GetAdditionalResource_BadRequestGivesFailResponse()
        {
            var result = JObject.Parse(new BritevexTools().GetAdditionalResource("<no es la solicitud"));

            Assert.Equal("FAIL", (string)result["ResultType"]);
            Assert.Equal("-1", (string)result["ErrorMessages"][0]["Code"]);
            Assert.Empty(result["ResultList"]);
        }
    }
}
