// Stand-in for the engine's helper for defined-name text (namedRangeHelper): what a name cannot hold becomes "_".
namespace ModelMakerEngine
{
    public static partial class namedRangeHelper
    {
        /// <summary>The text as a defined name takes it: what a name cannot hold becomes "_".</summary>
        public static string ReplaceInvalidNameCharsWithUnderscore(string text) => EquationNode.SafeName(text);
    }
}
