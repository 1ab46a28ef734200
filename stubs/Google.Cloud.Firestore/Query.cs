// Stand-in for the Google.Cloud.Firestore client: queries, snapshots and document writes over the
// local JSON-file database of FirestoreDb.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Google.Cloud.Firestore
{
    public class Query
    {
        internal readonly FirestoreDb Db;
        internal readonly string Path;
        private readonly List<Func<JObject, bool>> filters = new List<Func<JObject, bool>>();
        private readonly List<KeyValuePair<string, bool>> orderings = new List<KeyValuePair<string, bool>>();
        private int? limit;

        internal Query(FirestoreDb db, string path)
        {
            Db = db;
            Path = path;
        }

        private Query Copy()
        {
            Query query = new Query(Db, Path) { limit = limit };
            query.filters.AddRange(filters);
            query.orderings.AddRange(orderings);
            return query;
        }

        private Query Where(string field, object value, Func<int, bool> test)
        {
            Query query = Copy();
            query.filters.Add(doc =>
            {
                // The field name is looked up as one top-level key in this stub, whereas Firestore
                // reads a dotted name as a path into nested maps.
                int? result = Compare(doc[field], value);
                return result.HasValue && test(result.Value);
            });
            return query;
        }

        public Query WhereEqualTo(string field, object value) => Where(field, value, c => c == 0);
        public Query WhereGreaterThan(string field, object value) => Where(field, value, c => c > 0);
        public Query WhereGreaterThanOrEqualTo(string field, object value) => Where(field, value, c => c >= 0);
        public Query WhereLessThan(string field, object value) => Where(field, value, c => c < 0);
        public Query WhereLessThanOrEqualTo(string field, object value) => Where(field, value, c => c <= 0);

        public Query OrderBy(string field) => Order(field, false);
        public Query OrderByDescending(string field) => Order(field, true);

        private Query Order(string field, bool descending)
        {
            Query query = Copy();
            query.orderings.Add(new KeyValuePair<string, bool>(field, descending));
            return query;
        }

        public Query Limit(int count)
        {
            Query query = Copy();
            query.limit = count;
            return query;
        }

        /// <summary>Runs off the caller's thread, as a call to the cloud database would.</summary>
        public Task<QuerySnapshot> GetSnapshotAsync() => Task.Run(() => Snapshot());

        private QuerySnapshot Snapshot()
        {
            IEnumerable<JProperty> docs = (Db.Documents(Path, false)?.Properties() ?? Enumerable.Empty<JProperty>())
                .Where(p => filters.All(f => f((JObject)p.Value)) && orderings.All(o => p.Value[o.Key] != null));
            IOrderedEnumerable<JProperty> sorted = null;
            IComparer<JToken> comparer = Comparer<JToken>.Create(OrderValues);
            foreach (KeyValuePair<string, bool> o in orderings)
            {
                Func<JProperty, JToken> key = p => p.Value[o.Key];
                if (sorted == null)
                    sorted = o.Value ? docs.OrderByDescending(key, comparer) : docs.OrderBy(key, comparer);
                else
                    sorted = o.Value ? sorted.ThenByDescending(key, comparer) : sorted.ThenBy(key, comparer);
            }
            sorted = sorted == null ? docs.OrderBy(p => p.Name, StringComparer.Ordinal) : sorted.ThenBy(p => p.Name, StringComparer.Ordinal);
            IEnumerable<JProperty> result = limit.HasValue ? sorted.Take(limit.Value) : sorted;
            return new QuerySnapshot(result
                .Select(p => new DocumentSnapshot(new DocumentReference(Db, Path, p.Name), (JObject)p.Value.DeepClone()))
                .ToList());
        }

        /// <summary>Numbers compare by value, strings ordinally; any other pair does not compare (null).</summary>
        private static int? Compare(JToken stored, object value)
        {
            if (!(stored is JValue v)) return null;
            if ((v.Type == JTokenType.Integer || v.Type == JTokenType.Float) && (value is double || value is long || value is int))
                return Convert.ToDouble(v.Value).CompareTo(Convert.ToDouble(value));
            if (v.Type == JTokenType.String && value is string s)
                return Math.Sign(string.CompareOrdinal((string)v.Value, s));
            // A boolean, null or map value never matches in this stub, so WhereEqualTo with true
            // or null finds nothing, unlike Firestore, which matches equal values of those types.
            return null;
        }

        private static int OrderValues(JToken a, JToken b)
        {
            int rank = Rank(a).CompareTo(Rank(b));
            return rank != 0 ? rank : Compare(a, (b as JValue)?.Value) ?? 0;
        }

        /// <summary>
        /// Booleans rank after strings and compare as equal to each other in this stub, whereas
        /// Firestore orders them before numbers, with false before true.
        /// </summary>
        private static int Rank(JToken token)
        {
            switch (token.Type)
            {
                case JTokenType.Integer:
                case JTokenType.Float: return 1;
                case JTokenType.String: return 2;
                case JTokenType.Null: return 0;
                default: return 3;
            }
        }
    }

    public sealed class CollectionReference : Query
    {
        internal CollectionReference(FirestoreDb db, string path) : base(db, path)
        {
        }

        public DocumentReference Document(string id) => new DocumentReference(Db, Path, id);
    }

    public sealed class QuerySnapshot
    {
        internal QuerySnapshot(IReadOnlyList<DocumentSnapshot> documents)
        {
            Documents = documents;
        }

        public IReadOnlyList<DocumentSnapshot> Documents { get; }
    }

    public sealed class DocumentSnapshot
    {
        private readonly JObject data;

        internal DocumentSnapshot(DocumentReference reference, JObject data)
        {
            Reference = reference;
            this.data = data;
        }

        public DocumentReference Reference { get; }

        public Dictionary<string, object> ToDictionary() => (Dictionary<string, object>)ToValue(data);

        /// <summary>Maps come back as dictionaries, arrays as lists, whole numbers as long, fractions as double.</summary>
        private static object ToValue(JToken token)
        {
            switch (token)
            {
                case JObject map: return map.Properties().ToDictionary(p => p.Name, p => ToValue(p.Value));
                case JArray array: return array.Select(ToValue).ToList();
                default: return ((JValue)token).Value;
            }
        }
    }

    public sealed class DocumentReference
    {
        private readonly FirestoreDb db;
        private readonly string collection;
        private readonly string id;

        internal DocumentReference(FirestoreDb db, string collection, string id)
        {
            this.db = db;
            this.collection = collection;
            this.id = id;
        }

        /// <summary>Replaces the document, creating it if absent; with MergeAll, merges the fields into it.</summary>
        public Task SetAsync(object documentData, SetOptions options = null) => Task.Run(() =>
        {
            JObject docs = db.Documents(collection, true);
            JObject data = JObject.FromObject(documentData);
            if (options == SetOptions.MergeAll && docs[id] is JObject existing)
            {
                existing.Merge(data, new JsonMergeSettings { MergeArrayHandling = MergeArrayHandling.Replace, MergeNullValueHandling = MergeNullValueHandling.Merge });
            }
            else
            {
                docs[id] = data;
            }
            db.Save();
        });

        public Task DeleteAsync() => Task.Run(() =>
        {
            db.Documents(collection, false)?.Remove(id);
            db.Save();
        });
    }
}
