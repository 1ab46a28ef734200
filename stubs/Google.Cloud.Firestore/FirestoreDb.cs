// Stand-in for the Google.Cloud.Firestore client: the cloud database can't be reached here, so each
// project's documents live in "<projectId>.json" in the working directory. Sign-in is not rebuilt:
// the credentials file is ignored.
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Google.Cloud.Firestore
{
    public sealed class FirestoreDb
    {
        private readonly string filePath;
        // collection path -> document id -> document
        private readonly JObject collections;

        private FirestoreDb(string projectId)
        {
            filePath = Path.Combine(Directory.GetCurrentDirectory(), projectId + ".json");
            collections = File.Exists(filePath) ? Parse(File.ReadAllText(filePath)) : new JObject();
        }

        public static FirestoreDb Create(string projectId)
        {
            return new FirestoreDb(projectId);
        }

        public CollectionReference Collection(string path)
        {
            return new CollectionReference(this, path);
        }

        internal JObject Documents(string collection, bool create)
        {
            JObject docs = collections[collection] as JObject;
            if (docs == null && create)
            {
                docs = new JObject();
                collections[collection] = docs;
            }
            return docs;
        }

        internal void Save()
        {
            File.WriteAllText(filePath, collections.ToString(Formatting.Indented));
        }

        private static JObject Parse(string json)
        {
            using (JsonTextReader reader = new JsonTextReader(new StringReader(json)) { DateParseHandling = DateParseHandling.None })
            {
                return JObject.Load(reader);
            }
        }
    }

    public sealed class SetOptions
    {
        public static SetOptions MergeAll { get; } = new SetOptions();

        private SetOptions()
        {
        }
    }
}
