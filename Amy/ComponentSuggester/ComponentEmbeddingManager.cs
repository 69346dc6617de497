/*
 * Holds one shared, static index of components for the whole process: ScanComponentsAsync must
 * finish before FindNearestComponents is called, since it sets both the API client and the list.
 * The strings returned are the description texts themselves, which
 * OpenAiChatWrapper.FewShotComponents hands to its project factory.
 */
using OpenAI_API;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace ComponentSuggester
{
    // The components whose descriptions lie in a folder (one *.txt file each), with the embeddings of
    // their descriptions, to find those nearest a description by cosine similarity.
    public static class ComponentEmbeddingManager
    {
        private static OpenAIAPI api;
        private static List<KeyValuePair<string, float[]>> components = new List<KeyValuePair<string, float[]>>();

        public static bool ComponentsScanned { get; private set; }

        public static async Task ScanComponentsAsync(string folder, string apiKey)
        {
            // While a scan runs, ComponentsScanned reads false; the old list stays in use until
            // the new one is assigned whole at the end.
            ComponentsScanned = false;
            api = OpenAiChatWrapper.GetOpenAIAPI(apiKey);
            List<KeyValuePair<string, float[]>> found = new List<KeyValuePair<string, float[]>>();
            // Ordinal file order keeps the list, and so ties in ranking, the same from scan to
            // scan.
            foreach (string file in Directory.GetFiles(folder, "*.txt").OrderBy(f => f, StringComparer.Ordinal))
            {
                string description = File.ReadAllText(file).Trim();
                // One embedding request per file, awaited in turn; a failure leaves the previous
                // list and ComponentsScanned false.
                found.Add(new KeyValuePair<string, float[]>(description, await api.Embeddings.GetEmbeddingsAsync(description)));
            }
            components = found;
            ComponentsScanned = true;
        }

        // The descriptions at least minSimilarity alike, most alike first, at most count of them.
        public static List<string> FindNearestComponents(string description, double minSimilarity, int count)
        {
            // Runs the request on the thread pool and blocks until the embedding arrives.
            float[] embedding = Task.Run(() => api.Embeddings.GetEmbeddingsAsync(description)).Result;
            return components
                .Select(c => new { c.Key, Similarity = Cosine(embedding, c.Value) })
                .Where(c => c.Similarity >= minSimilarity)
                .OrderByDescending(c => c.Similarity)
                .Take(count)
                .Select(c => c.Key)
                .ToList();
        }

        /// <summary>
        /// Compares only the first min(a, b) dimensions and gives 0 when either vector is all
        /// zeros. For a = [1, 0] and b = [1, 1]: dot 1, aa 1, bb 2, so 1 / √2 ≈ 0.707.
        /// </summary>
        private static double Cosine(float[] a, float[] b)
        {
            double dot = 0, aa = 0, bb = 0;
            for (int i = 0; i < Math.Min(a.Length, b.Length); i++) { dot += a[i] * b[i]; aa += a[i] * a[i]; bb += b[i] * b[i]; }
            return aa == 0 || bb == 0 ? 0 : dot / Math.Sqrt(aa * bb);
        }
    }
}
