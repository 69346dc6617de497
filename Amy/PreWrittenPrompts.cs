/*
 * Holds a fixed instruction text for a language model that is sent unchanged.
 */
namespace Amy
{
    // Prompts written out once and sent as they are.
    internal static class PreWrittenPrompts
    {
        /// <summary>
        /// The text ends with a colon and a space, so a component description can be appended
        /// directly after it.
        /// </summary>
        internal const string queryPrompt_fewShotExamples = @"You are an expert financial modeller. I will give you examples of formulas from similar model blocks, and you will use them to write Calmeto formulas for my model. Use the examples as a guide, but tailor every formula to my model: keep the names in square brackets, don't put numbers into formulas, and write separate formulas for any new items you need. The component I am writing formulas for is described as follows: ";
    }
}
