/*
 * Keeps one process-wide choice of language model and key, set by SetAPIKey, and AI builds a new
 * AmyWrapperBase from whatever was last stored. SetAPIKey must therefore run before AI.
 */
using ModelMakerEngine;
using System;

namespace Amy
{
    public static class AIWrapperFactory
    {
        private static LLMToUse SelectedLLM;
        private static string AIKey;

        public static void SetAPIKey(LLMToUse selectedLLM, string apiKey)
        {
            SelectedLLM = selectedLLM;
            AIKey = apiKey;
        }

        /// <summary>
        /// Only one enum value yields a wrapper, which gets the stored key, the role and the
        /// project loader. The other named value and any unknown value throw.
        /// </summary>
        public static AmyWrapperBase AI(Amy.AmyType type, Func<string, IProject?> loadComponent)
        {
            switch (SelectedLLM)
            {
                case LLMToUse.ClaudeSonnet4_5:
                    return new OpenAiChatWrapper(AIKey, type, loadComponent);

                case LLMToUse.Gpt4o:
                    throw new NotSupportedException("GPT-4o support coming soon");

                default:
                    throw new InvalidOperationException($"Unknown LLM selected: {SelectedLLM}");
            }
        }
    }
}
