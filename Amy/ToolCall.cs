/*
 * Represents one tool call from a JSON reply. Newtonsoft.Json fills Name and Arguments, NameEnum
 * turns the name into a FunctionKind, and ParseArguments converts the raw arguments into a string
 * dictionary.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics;

internal sealed class ToolCall
{
    private string _name;
    private object _arguments;

    [JsonProperty("name")]
    public string Name
    {
        get { return _name; }
        set { _name = value; }
    }

    public FunctionKind NameEnum
    {
        get
        {
            string name = Name;
            // Names are compared exactly and case-sensitively. "function_a" maps to
            // getSimilarFormulas, and any other name, including null, maps to unknownFunction.
            if (name == "function_b")
            {
                return FunctionKind.FunctionB;
            }
            if (name == "function_a")
            {
                return FunctionKind.getSimilarFormulas;
            }
            return FunctionKind.unknownFunction;
        }
    }

    [JsonProperty("arguments")]
    public object Arguments
    {
        get { return _arguments; }
        set { _arguments = value; }
    }

    /// <summary>
    /// Any exception returns null, including a null Arguments or values that are not strings, so
    /// callers must check for null before use.
    /// </summary>
    public Dictionary<string, string> ParseArguments()
    {
        try
        {
            return JsonConvert.DeserializeObject<Dictionary<string, string>>(Arguments.ToString());
        }
        catch (Exception)
        {
            Debugger.Break();
            return null;
        }
    }
}
