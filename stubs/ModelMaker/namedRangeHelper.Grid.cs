// Grid's addition to the engine stand-in: the engine's helper for defined-name text (005 calls it).
namespace ModelMakerEngine
{
    public static partial class namedRangeHelper
    {
        /// <summary>The text as a defined name takes it: what a name cannot hold becomes "_".</summary>
        public static string ReplaceInvalidNameCharsWithUnderscore(string text) => EquationNode.SafeName(text);
    }
}
