// Stand-in for the runtime that hides some of the code's own strings (ResourceStrings in App,
// StringResolver in AM). By the owner's rule nothing is decoded: each call returns a marker that
// names the hidden string's number, so the code runs without its real text.

/// <summary>Hidden strings of the model-import helpers (App).</summary>
public static class ResourceStrings
{
    public static string GetDecodedString(int id) => HiddenString.Marker(id);
}

/// <summary>Hidden strings of the Excel interop helpers (AM).</summary>
public static class StringResolver
{
    public static string ak(int id) => HiddenString.Marker(id);
}

internal static class HiddenString
{
    // Plain word characters only, so a marker is also a valid (literal) regular expression.
    internal static string Marker(int id) => "hidden_string_" + id;
}
