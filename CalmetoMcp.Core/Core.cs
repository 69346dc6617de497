// CalmetoMcp.Core: the shapes the MCP server and the add-in's COM API share (error codes,
// problems, validation results) and their JSON form.
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;

namespace CalmetoMcp.Core.Abstractions
{
    public enum ErrorCode { InvalidArgument, NotFound, NoModelOpen, ValidationPending, ValidationFailed, Internal }
}

namespace CalmetoMcp.Core.Dto
{
    /// <summary>One validation finding. Severity is "error", "warning" or "info".</summary>
    public sealed class ProblemDto
    {
        public string Code { get; set; }
        public string Severity { get; set; }
        public string Message { get; set; }
        /// <summary>The model item the finding is on; null for the whole model.</summary>
        public string Item { get; set; }
    }

    /// <summary>The result of a validation: ok when no finding is an error.</summary>
    public sealed class ValidateResult
    {
        public bool Ok { get; set; }
        public int ErrorCount { get; set; }
        public int WarningCount { get; set; }
        public List<ProblemDto> Problems { get; set; } = new List<ProblemDto>();
        public List<string> Messages { get; set; } = new List<string>();

        public static ValidateResult From(IEnumerable<ProblemDto> problems, IEnumerable<string> messages)
        {
            var list = (problems ?? Enumerable.Empty<ProblemDto>()).Where(p => p != null).ToList();
            var errors = list.Count(p => p.Severity == "error");
            return new ValidateResult
            {
                Ok = errors == 0,
                ErrorCount = errors,
                WarningCount = list.Count(p => p.Severity == "warning"),
                Problems = list,
                Messages = (messages ?? Enumerable.Empty<string>()).ToList()
            };
        }
    }
}

namespace CalmetoMcp.Core.Json
{
    /// <summary>camelCase names, enums as their names, nulls left out.</summary>
    public static class CalmetoJson
    {
        static readonly JsonSerializerSettings settings = new JsonSerializerSettings
        {
            ContractResolver = new CamelCasePropertyNamesContractResolver(),
            NullValueHandling = NullValueHandling.Ignore,
            Converters = { new StringEnumConverter() }
        };
        public static string Serialize(object value) => JsonConvert.SerializeObject(value, settings);
    }
}

namespace CalmetoMcp.Core.Tools
{
    using CalmetoMcp.Core.Abstractions;

    /// <summary>A tool's answer as JSON: {"ok":false,"error":{"code":..,"message":..,"details":..}} for a failure.</summary>
    public sealed class ToolResult
    {
        ToolResult(string json) { Json = json; }
        public string Json { get; }
        public static ToolResult Error(ErrorCode code, string message, object details) =>
            new ToolResult(CalmetoMcp.Core.Json.CalmetoJson.Serialize(new { ok = false, error = new { code, message, details } }));
    }
}
