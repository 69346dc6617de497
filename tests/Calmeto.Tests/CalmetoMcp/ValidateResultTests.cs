/*
 * Tests how ValidateResult.From counts problems by severity and sets Ok, and the exact JSON
 * produced by ToolResult.Error and by CalmetoJson.Serialize.
 */
using CalmetoMcp.Core.Abstractions;
using CalmetoMcp.Core.Dto;
using CalmetoMcp.Core.Json;
using CalmetoMcp.Core.Tools;
using Xunit;

namespace Calmeto.Tests.CalmetoMcp
{
    public class ValidateResultTests
    {
        /// <summary>
        /// Ok holds only when no problem has severity "error". "info" is counted as neither an
        /// error nor a warning. An empty list gives Ok with both counts at zero.
        /// </summary>
        [Theory]
        [InlineData(new[] { "warning", "info" }, true, 0, 1)]
        [InlineData(new[] { "error", "warning", "error" }, false, 2, 1)]
        [InlineData(new string[0], true, 0, 0)]
        public void From_IsOkOnlyWithoutErrors(string[] severities, bool ok, int errors, int warnings)
        {
            var r = ValidateResult.From(System.Array.ConvertAll(severities, s => new ProblemDto { Severity = s }), null);
            Assert.Equal((ok, errors, warnings), (r.Ok, r.ErrorCount, r.WarningCount));
        }

        [Fact]
        public void ErrorEnvelope_NamesTheCode()
        {
            Assert.Equal("{\"ok\":false,\"error\":{\"code\":\"NoModelOpen\",\"message\":\"none\"}}", ToolResult.Error(ErrorCode.NoModelOpen, "none", null).Json);
            // With null problems and null messages, the result still serializes with empty arrays
            // and camel-case names, with "ok" first.
            Assert.Equal("{\"ok\":true,\"errorCount\":0,\"warningCount\":0,\"problems\":[],\"messages\":[]}", CalmetoJson.Serialize(ValidateResult.From(null, null)));
        }
    }
}
