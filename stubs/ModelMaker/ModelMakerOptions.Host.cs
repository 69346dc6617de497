// Host's addition to the engine's options: the release server the add-in's update check asks.
namespace ModelMakerEngine
{
    public partial class ModelMakerOptions
    {
        public static string ReleaseServerURL { get => Opt(nameof(ReleaseServerURL), "https://api.eu.cryptlex.com/v3"); set => Put(nameof(ReleaseServerURL), value); }
    }
}
