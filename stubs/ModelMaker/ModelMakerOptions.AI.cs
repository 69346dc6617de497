// Stand-in for the engine's options (added by AI): the OpenAI API address Amy's wrapper uses.
namespace ModelMakerEngine
{
    public partial class ModelMakerOptions
    {
        /// <summary>OpenAI API address format ({0} version, {1} endpoint), e.g. http://127.0.0.1:5005/{0}/{1}; unset keeps the library's own.</summary>
        public static string ApiUrlFormat { get => Opt(nameof(ApiUrlFormat), (string)null); set => Put(nameof(ApiUrlFormat), value); }
    }
}
