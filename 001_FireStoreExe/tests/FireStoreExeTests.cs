/*
 * Runs FireStoreExe.exe end to end. Each test starts it under mono in its own temporary folder,
 * passes it argument lists and input files, and checks its exit code and the files it writes. The
 * database is read back by parsing test-project.json in that folder directly, not through the
 * program. The first argument picks the operation: C, C0 and C1 upload, R, RJ and RX read to CSV,
 * JSON or XML, U updates and D deletes. The second argument names the collection and any
 * detail-table prefixes, and the third gives a key or a where list. Exit codes carry counts for C,
 * R and U, 0 for the other successful runs here, and 253 to 255 for errors.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace FireStoreExe.Tests
{
    /// <summary>
    /// Runs FireStoreExe.exe under Mono as its user does, from a temporary folder that holds the
    /// program, its credentials file and the stand-in database file.
    /// </summary>
    public class FireStoreExeTests : IDisposable
    {
        /// <summary>
        /// project_id names the database file test-project.json, which Collection reads.
        /// application_id and api_key are the values the tests expect stamped on every uploaded
        /// document and used to scope reads.
        /// </summary>
        private const string Credentials = "{\n  \"project_id\": \"test-project\",\n  \"application_id\": \"app\",\n  \"api_key\": \"key\"\n}\n";
        /// <summary>
        /// A001 has two DataDetail rows and one DataDetail2 row, and A002 has none. The qty values
        /// 5 and 12 fall on either side of the thresholds the read, delete and update tests use.
        /// </summary>
        private const string Orders = @"{""DataCount"":2,""DataItem"":[
            {""ordno"":""A001"",""qty"":5,""imaxno"":2,""bimaxno"":1,
             ""DataDetail"":[{""item"":""tea"",""n"":1},{""item"":""cake"",""n"":2}],""DataDetail2"":[{""memo"":""gift""}]},

            {""ordno"":""A002"",""qty"":12,""imaxno"":0,""bimaxno"":0}]}";
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets a fresh folder with an
        /// empty database, and Dispose removes it.
        /// </summary>
        private readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "firestoreexe-" + Guid.NewGuid())).FullName;

        public FireStoreExeTests()
        {
            // The program and its libraries must already sit in the test output folder; they are
            // copied so the program runs beside its credentials and database file.
            foreach (string file in new[] { "FireStoreExe.exe", "Google.Cloud.Firestore.dll", "Newtonsoft.Json.dll" })
            {
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(dir, file));
            }
            File.WriteAllText(Path.Combine(dir, "alnovio-firestore.json"), Credentials);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private string InDir(string name) => Path.Combine(dir, name);

        /// <summary>
        /// Each argument is wrapped in double quotes so temporary paths stay one argument. The
        /// working directory is the test folder because the program finds its credentials and
        /// database file relative to it.
        /// </summary>
        private Process Start(params string[] args)
        {
            return Process.Start(new ProcessStartInfo("mono", "FireStoreExe.exe " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                WorkingDirectory = dir,
                UseShellExecute = false
            });
        }

        /// <summary>
        /// Fails the test if the program runs longer than 60 seconds, so a hang cannot block the
        /// whole run.
        /// </summary>
        private int Run(params string[] args)
        {
            using (Process process = Start(args))
            {
                Assert.True(process.WaitForExit(60000), "FireStoreExe did not end");
                return process.ExitCode;
            }
        }

        /// <summary>
        /// Returns the orders collection keyed by document id. This throws if the program never
        /// created the database file.
        /// </summary>
        private JObject Collection() => (JObject)JObject.Parse(File.ReadAllText(InDir("test-project.json")))["orders"];

        private int Upload(string type, string tables, string key, string json)
        {
            File.WriteAllText(InDir("in.json"), json);
            // Upload arguments are operation, tables, key list, input file and error file. On
            // success the exit code is the number of documents written.
            return Run(type, tables, key, InDir("in.json"), InDir("err.txt"));
        }

        private string[] Read(string where, string fields)
        {
            File.WriteAllText(InDir("fields.txt"), fields);
            // Reads always pass three table names, so the fields file holds one line of main
            // fields, then one of DataDetail fields, then one of DataDetail2 fields.
            int count = Run("R", "orders,dt,dt2", where, InDir("out.csv"), InDir("fields.txt"));
            string[] lines = File.ReadAllLines(InDir("out.csv"));
            // The exit code must equal the number of main-document lines, which start with MM.
            Assert.Equal(lines.Count(l => l.StartsWith("MM,")), count);
            return lines;
        }

        [Fact]
        public void UploadFlattensDetailRowsAndStampsScope()
        {
            Assert.Equal(2, Upload("C", "orders,dt,dt2", "pkey=ordno", Orders));
            JObject doc = (JObject)Collection()["A001"];
            // Detail rows are expected as plain fields named by table prefix: the cake row of
            // DataDetail under dt2 and the gift row of DataDetail2 under dt21. The DataDetail
            // array itself is not kept.
            Assert.Equal("cake", (string)doc["dt2"]["item"]);
            Assert.Equal("gift", (string)doc["dt21"]["memo"]);
            Assert.Null(doc["DataDetail"]);
            Assert.Equal("app", (string)doc["application_id"]);
            Assert.Equal("key", (string)doc["api_key"]);
        }

        [Fact]
        public void UploadLeavesExistingKeysAloneUnlessC1()
        {
            Upload("C", "orders", "pkey=ordno", Orders);
            // Only A002's qty changes, so reading it back shows whether a later upload overwrote
            // the document.
            string changed = Orders.Replace("\"qty\":12", "\"qty\":13");
            // With C0 the existing keys A001 and A002 are skipped, so the count is 0 and qty stays
            // 12. C1 then rewrites both.
            Assert.Equal(0, Upload("C0", "orders", "pkey=ordno", changed));
            Assert.Equal(12, (int)Collection()["A002"]["qty"]);
            Assert.Equal(2, Upload("C1", "orders", "pkey=ordno", changed));
            Assert.Equal(13, (int)Collection()["A002"]["qty"]);
        }

        [Fact]
        public void UploadWithNumericKeyFindsExistingDocuments()
        {
            string items = "{\"DataCount\":1,\"DataItem\":[{\"no\":7,\"name\":\"x\"}]}";
            // The n' prefix makes the key numeric, so the document id becomes "7". The second
            // upload finds it and writes nothing.
            Assert.Equal(1, Upload("C", "orders", "pkey=n'no", items));
            Assert.Equal(0, Upload("C", "orders", "pkey=n'no", items));
            Assert.Equal("x", (string)Collection()["7"]["name"]);
        }

        [Fact]
        public void ReadWritesMainAndDetailLines()
        {
            Upload("C", "orders,dt,dt2", "pkey=ordno", Orders);
            // Both orders pass qty>=1. A001's note is missing, which leaves an empty last field.
            // Each DataDetail row follows its order as a DD line and each DataDetail2 row as a DD2
            // line.
            Assert.Equal(new[] { "MM,A001,5,", "DD,tea,1", "DD,cake,2", "DD2,gift", "MM,A002,12," },
                Read("n'qty>=1", "ordno,n'qty,note\nitem,n'n\nmemo\n"));
        }

        [Fact]
        public void ReadJsonExportsDocumentsWithDetails()
        {
            // Adds escaped quotes, a backslash, booleans and nulls, both to a main document and to
            // a detail row, to check that the JSON export keeps their types and escaping.
            Upload("C", "orders,dt,dt2", "pkey=ordno", Orders.Replace("\"qty\":5,", "\"qty\":5,\"note\":\"a \\\"b\\\" \\\\ c\",\"paid\":true,\"memo\":null,")
                .Replace("\"cake\"", "\"cake \\\"x\\\"\",\"hot\":false,\"memo\":null"));
            Assert.Equal(0, Run("RJ", "orders", "ordno=A001", InDir("out.json")));
            JObject result = JObject.Parse(File.ReadAllText(InDir("out.json")));
            Assert.Equal(1, (int)result["DataCount"]);
            // RJ exits with 0 rather than a count, and reports success as DataResult "0000".
            Assert.Equal("0000", (string)result["DataResult"]);
            Assert.Equal(5, (int)result["DataItem"][0]["qty"]);
            Assert.Equal("a \"b\" \\ c", (string)result["DataItem"][0]["note"]);
            Assert.True((bool)result["DataItem"][0]["paid"]);
            Assert.Equal(JTokenType.Null, result["DataItem"][0]["memo"].Type);
            Assert.Contains(result["DataItem"][0]["DataDetail"], detail => (string)detail["item"] == "cake \"x\"" && !(bool)detail["hot"]);
        }

        [Fact]
        public void ReadXmlExportsDocuments()
        {
            // The note holds < and & so the XML export must escape them. qty>10 then selects only
            // A002.
            Upload("C", "orders,dt", "pkey=ordno", Orders.Replace("\"qty\":12,", "\"qty\":12,\"note\":\"<b> & \",\"memo\":null,"));
            Assert.Equal(0, Run("RX", "orders", "n'qty>10", InDir("out.xml")));
            XElement data = XDocument.Load(InDir("out.xml")).Root;
            Assert.Equal("1", (string)data.Element("DataCount"));
            Assert.Equal("A002", (string)data.Element("DataItem").Element("ordno"));
            Assert.Equal("<b> & ", (string)data.Element("DataItem").Element("note"));
        }

        [Fact]
        public void UpdateMergesFieldsAndStampsChangeDate()
        {
            // Seeds the database by hand so the update meets a document with known fields and an
            // old changedate.
            File.WriteAllText(InDir("test-project.json"), "{\"orders\":{\"A001\":{\"ordno\":\"A001\",\"qty\":5,\"note\":\"old\","
                + "\"application_id\":\"app\",\"api_key\":\"key\",\"changedate\":\"2000/01/01 00:00\"}}}");
            // Each line lists key and field assignments for one document. A000 does not exist, so
            // only the A001 line counts toward the exit code of 1.
            File.WriteAllText(InDir("upd.txt"), "ordno=A000,n'qty=1\nordno=A001,n'qty=9,note=new\n");
            Assert.Equal(1, Run("U", "orders", "pkey=ordno", InDir("upd.txt"), InDir("err.txt")));
            JObject doc = (JObject)Collection()["A001"];
            Assert.Equal(9, (int)doc["qty"]);
            Assert.Equal("new", (string)doc["note"]);
            Assert.Equal("app", (string)doc["application_id"]);
            Assert.NotEqual("2000/01/01 00:00", (string)doc["changedate"]);
            // The stamp must appear under changedate only.
            Assert.Null(doc["changdate"]);
        }

        [Fact]
        public void DeleteRemovesMatchingDocuments()
        {
            Upload("C", "orders", "pkey=ordno", Orders);
            // Only A001 has qty below 10. Delete exits with 0 and leaves A002.
            Assert.Equal(0, Run("D", "orders", "n'qty<10", InDir("del.txt")));
            Assert.Equal(new[] { "A002" }, Collection().Properties().Select(p => p.Name));
        }

        [Fact]
        public void ReadsReachOnlyDocumentsOfTheirScope()
        {
            // B1 passes ordno>=A, since "B1" sorts after "A" ordinally, so only its different
            // application_id can keep it out of the read.
            File.WriteAllText(InDir("test-project.json"), "{\"orders\":{\"B1\":{\"ordno\":\"B1\",\"application_id\":\"other\",\"api_key\":\"key\"}}}");
            Upload("C", "orders", "pkey=ordno", Orders);
            Assert.Equal(new[] { "MM,A001", "MM,A002" }, Read("ordno>=A", "ordno"));
        }

        [Theory]
        [InlineData("ordno=A002", "A002")]
        [InlineData("n'qty=7", "A003")]
        [InlineData("n'qty>5", "A002 A003")]
        [InlineData("n'qty>=7", "A002 A003")]
        [InlineData("n'qty<7", "A001")]
        [InlineData("n'qty<=7", "A001 A003")]
        [InlineData("ordno>A001,ordno<=A002", "A002")]
        [InlineData("qty>1", "")]
        [InlineData("n'qty>x", "A001 A002 A003")]
        [InlineData("order=n'qty desc", "A002 A003 A001")]
        [InlineData("order=n'qty,limit=2", "A001 A003")]
        [InlineData("order=note", "A003")]
        public void WhereConditionsSelectAndOrder(string where, string expected)
        {
            // A002's 12.5 checks that fractions compare with whole numbers, and only A003 has a
            // note. "qty>1" lacks n', so a string is compared with numbers and nothing matches.
            // "n'qty>x" has no number, and the condition is expected to be dropped. Ordering by
            // note keeps only documents that have that field.
            Upload("C", "orders", "pkey=ordno", "{\"DataCount\":3,\"DataItem\":[{\"ordno\":\"A001\",\"qty\":5},"
                + "{\"ordno\":\"A002\",\"qty\":12.5},{\"ordno\":\"A003\",\"qty\":7,\"note\":\"n\"}]}");
            // Strips the "MM," prefix to leave the ordno of each line.
            string[] keys = Read(where, "ordno").Select(l => l.Substring(3)).ToArray();
            Assert.Equal(expected, string.Join(" ", keys));
        }

        [Fact]
        public void ErrorsEndWithTheirExitCodes()
        {
            // No arguments give 253, an unknown operation or too few arguments give 255, and a
            // credentials file without project_id gives 254.
            Assert.Equal(253, Run());
            Assert.Equal(255, Run("X", "orders", "ordno=A001", InDir("out.csv"), InDir("fields.txt")));
            Assert.Equal(255, Run("R", "orders"));
            // The second item has no ordno. The upload fails with 255 and an ERROR: line, yet
            // A001, written before it, stays in the database.
            Assert.Equal(255, Upload("C", "orders", "pkey=ordno", "{\"DataCount\":2,\"DataItem\":[{\"ordno\":\"A001\"},{\"qty\":1}]}"));
            Assert.StartsWith("ERROR:", File.ReadAllText(InDir("err.txt")));
            Assert.Equal(new[] { "A001" }, Collection().Properties().Select(p => p.Name));
            File.WriteAllText(InDir("alnovio-firestore.json"), "{\n  \"application_id\": \"app\"\n}\n");
            Assert.Equal(254, Run("RJ", "orders", "ordno=A001", InDir("out.json")));
        }

        [Fact]
        public void CancelInTheProgressWindowEndsTheUpload()
        {
            // 20000 items keep the upload running long enough for its progress window to be
            // clicked.
            File.WriteAllText(InDir("big.json"), "{\"DataCount\":20000,\"DataItem\":["
                + string.Join(",", Enumerable.Range(0, 20000).Select(i => "{\"ordno\":\"K" + i + "\"}")) + "]}");
            using (Process upload = Start("C", "orders", "pkey=ordno", InDir("big.json"), InDir("err.txt")))
            {
                // Clicks the progress window's Cancel button, found by its caption, once it shows.
                File.WriteAllText(InDir("click.sh"), "for w in $(xdotool search --onlyvisible --name .); do "
                    + "[ \"$(xdotool getwindowname $w)\" = 取消 ] && xdotool mousemove --window $w 5 5 click 1 && exit 0; done; exit 1");
                // Retries the click up to 100 times, stopping once the script reports a click or
                // the upload has already ended.
                for (int i = 0; i < 100 && !upload.HasExited; i++)
                {
                    using (Process xdotool = Process.Start(new ProcessStartInfo("bash", InDir("click.sh")) { UseShellExecute = false }))
                    {
                        xdotool.WaitForExit();
                        if (xdotool.ExitCode == 0) break;
                    }
                }
                Assert.True(upload.WaitForExit(30000), "Cancel did not end the upload");
                Assert.Equal(255, upload.ExitCode);
            }
            // Cancelling must stop the upload partway, so fewer than all 20000 documents are
            // stored.
            Assert.True(Collection().Count < 20000);
        }
    }
}
