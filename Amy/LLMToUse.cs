namespace Amy
{
    // The language models AIWrapperFactory can be set to.
    public enum LLMToUse { ClaudeSonnet4_5, Gpt4o }
}
