/*
 * Connects file-based requests to a Cloud Firestore database: most public methods take a table
 * name, a condition string and file paths, run a query or write, and report through an output file
 * and an integer result. The constructor must run first. It points the Google credentials variable
 * at a JSON file in the base directory, pulls a project id, application id and api key from that
 * file, and opens the database. SetQuery turns a comma-separated condition string into a query
 * that is always scoped to that application id and api key, and every read, update, insert and
 * delete goes through it. All methods share the iState field, which holds the last result code or
 * a count and is also what each method returns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Threading.Tasks;
using Google.Cloud.Firestore;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


namespace FireStoreExe
{
    class DpFirestore
    {
        /// <summary>
        /// Result codes kept in iState. Counts of zero or more also land in iState on success, so a
        /// count of 0 cannot be told apart from RESULT_SUCCES.
        /// </summary>
        public static int RESULT_RUNNING = 999;
        public static int RESULT_SUCCES = 0;
        public static int RESULT_FAIL = -1;

        private FirestoreDb db = null;
        /// <summary>
        /// Shared by every method and overwritten at the start of each call, so the value read
        /// through GetDbState reflects only the most recent operation.
        /// </summary>
        private int iState = RESULT_RUNNING;
        /// <summary>
        /// The three values below are filled from the credentials file in the constructor. The last
        /// two are stamped onto inserted records and required by every query in SetQuery.
        /// </summary>
        private string project_id = "";
        private string application_id = "";
        private string api_key = "";
        /// <summary>
        /// Reads the credentials file line by line with plain string matching rather than a JSON
        /// parser, so each key and its value must sit on one line. The database is opened only when
        /// a project id was found. Otherwise, or when creation throws, db stays null and the state
        /// is RESULT_FAIL. Callers should check GetDbState before using the other methods, which
        /// dereference db.
        /// </summary>
        public DpFirestore()
        {
            iState = RESULT_RUNNING;
            string jsonPath = AppDomain.CurrentDomain.BaseDirectory + "alnovio-firestore.json";
            // Set before FirestoreDb.Create below, which takes its default credentials from this
            // variable; the same file also supplies the ids read next.
            Environment.SetEnvironmentVariable("GOOGLE_APPLICATION_CREDENTIALS", jsonPath);
            StreamReader sr = new StreamReader(jsonPath);
            if (sr != null)
            {
                while (sr.Peek() >= 0)
                {
                    string strLine = sr.ReadLine();
                    // Takes the text between the first and second colon, then drops commas and
                    // quotes. For example, a line  "project_id": "p1",  gives p1. The else-if
                    // chain means a line matching more than one key is used only for the first
                    // one.
                    if (strLine.Contains("project_id") && strLine.Split(':').Length > 1)
                    {
                        project_id = strLine.Split(':')[1].Replace(",", "").Replace("\"", "").Trim() ;
                    }
                    else if(strLine.Contains("application_id") && strLine.Split(':').Length > 1)
                    {
                        // Unlike the other two keys, this strips all quotes and the key prefix and
                        // keeps the rest of the line, so a value containing a colon is kept whole
                        // here.
                        application_id = strLine.Replace("\"", "").Replace("application_id:", "").Replace(",", "").Trim() ;
                    }
                    else if(strLine.Contains("api_key") && strLine.Split(':').Length > 1)
                    {
                        api_key = strLine.Split(':')[1].Replace(",", "").Replace("\"", "").Trim() ;
                    }
                }
                sr.Close();
            }
            // An empty project id, such as from a missing key, fails without attempting a
            // connection.
            if (!project_id.Equals(""))
            {
                try
                {
                    // On success the state becomes RESULT_SUCCES, so a fresh instance reports 0
                    // rather than RESULT_RUNNING.
                    db = FirestoreDb.Create(project_id);
                    
                    iState = RESULT_SUCCES;
                }
                catch (Exception)
                {
                    db = null;
                    iState = RESULT_FAIL;
                }
            }
            else
            {
                iState = RESULT_FAIL;
            }
        }

        public int GetDbState()
        {
            return iState;
        }

        /// <summary>
        /// Uploads records from a JSON request file shaped like the output of GetJsonDataAsync: a
        /// DataCount number and a DataItem array whose items may hold DataDetail and DataDetail2
        /// arrays. Each record is written as a document whose id is its primary key value.
        /// UpdateType 0 skips keys that already exist, and any other value overwrites. Per-record
        /// errors go to strFieldPath. The return value is the number of records written, or
        /// RESULT_FAIL.
        /// </summary>
        public async Task<int> InsertDataAsync(string strTableName, string strWhere, string strFilePath, string strFieldPath,int UpdateType)
        {
            if (!strTableName.Equals("") && !strWhere.Equals("") && !strFilePath.Equals(""))
            {
                iState = RESULT_RUNNING;

                string strMainTable = "";
                string strDetailTable = "";
                string strDetailTable2 = "";
                // strTableName lists up to three names, main,detail,detail2. The detail names
                // become key prefixes inside the main document, not separate collections.
                string[] arrTableName = strTableName.Split(',');
                if (arrTableName.Length > 0)
                {
                    strMainTable = arrTableName[0].Trim();
                }
                if (arrTableName.Length > 1)
                {
                    strDetailTable = arrTableName[1].Trim();
                }
                if (arrTableName.Length > 2)
                {
                    strDetailTable2 = arrTableName[2].Trim();
                }
                string strPkey = "";
                // Everything after the first '=' is the key field. For example, "pkey=n'orderno"
                // gives n'orderno, where the n' prefix marks it as numeric for SetQuery. Without
                // "pkey=" the key stays empty, and every record then fails when the key is looked
                // up.
                if (strWhere.Contains("pkey="))
                {
                    string[] keyval = strWhere.Split('=');
                    strPkey = keyval[1].Trim();
                }
                string json = "";
                // Non-blank lines are joined without separators, so the whole file is parsed as
                // one JSON text.
                foreach (string line in System.IO.File.ReadLines(strFilePath))
                {
                    if (!line.Trim().Equals(""))
                    {
                        json += line;
                    }
                }
                if (!json.Trim().Equals(""))
                {
                    JObject obj = JObject.Parse(json);
                    int iDataCount = 0;
                    // DataCount, not the length of DataItem, controls the loop. A count larger
                    // than the array makes the index past the end throw outside the per-record
                    // try, and that exception leaves the method.
                    if (obj["DataCount"] != null)
                    {
                        iDataCount = (int)obj["DataCount"];
                    }
                    int iSuccessCount = 0;
                    MsgForm f = new MsgForm();
                    f.Show();
                    f.ShowMsg("上傳中...", 0, iDataCount);
                    if (obj["DataItem"] != null && iDataCount>0)
                    {
                        for (int i = 0; i < iDataCount; i++)
                        {
                            f.ShowMsg("上傳中...", i + 1, iDataCount);
                            Dictionary<string, object> dicData = deserializeToDictionary(obj["DataItem"][i].ToString());

                            // Assigning through the indexer adds or replaces the entry. These
                            // stamps let SetQuery find the record later and record when it was
                            // last written.
                            try { dicData["application_id"] = application_id; } catch { dicData.Add("application_id", application_id); }
                            try { dicData["api_key"] = api_key; } catch { dicData.Add("api_key", api_key); }
                            try { dicData["changedate"] = DateTime.Now.ToString("yyyy/MM/dd HH:mm"); } catch { dicData.Add("changedate", DateTime.Now.ToString("yyyy/MM/dd HH:mm")); }

                            // Each DataDetail entry becomes a nested map under the detail name
                            // plus a 1-based counter. For example, with detail name dt and two
                            // entries, the keys are dt1 and dt2. If no detail name was given, the
                            // DataDetail array is left in the record as parsed.
                            if (obj["DataItem"][i]["DataDetail"] != null && !strDetailTable.Equals(""))
                            {
                                int detailCount = 0;
                                foreach (var s in (JArray)obj["DataItem"][i]["DataDetail"])
                                {
                                    detailCount++;
                                    // Doubled braces are collapsed to single ones before the entry
                                    // is parsed.
                                    Dictionary<string, object> dicDetail = deserializeToDictionary(s.ToString().Replace("{{", "{").Replace("}}", "}"));
                                    string detailkey = strDetailTable + detailCount;
                                    // Add throws if the record already has a field with this
                                    // generated name. The exception escapes the method, because
                                    // this code is outside the per-record try.
                                    dicData.Add(detailkey, dicDetail);
                                }
                                // The raw array is dropped so only the numbered maps are stored.
                                dicData.Remove("DataDetail");
                            }
                            if (obj["DataItem"][i]["DataDetail2"] != null && !strDetailTable2.Equals(""))
                            {
                                int detailCount = 0;
                                foreach (var s in (JArray)obj["DataItem"][i]["DataDetail2"])
                                {
                                    detailCount++;
                                    Dictionary<string, object> dicDetail = deserializeToDictionary(s.ToString().Replace("{{", "{").Replace("}}", "}"));
                                    string detailkey = strDetailTable2 + detailCount;
                                    dicData.Add(detailkey, dicDetail);
                                }
                                dicData.Remove("DataDetail2");
                            }

                            try
                            {
                                // The key value comes from the record's own field, with the numeric
                                // marker stripped. A record without that field fails like any other
                                // write error.
                                string mainKey = dicData[strPkey.Replace("n'", "")].ToString();
                                CollectionReference collRef = db.Collection(strMainTable);
                                // The key's value is fed back as an equality condition. For
                                // example, n'orderno with 123 gives "n'orderno=123", which becomes
                                // a numeric match on orderno within this application id and api
                                // key.
                                Query query = SetQuery(collRef, strPkey + "=" + mainKey);
                                QuerySnapshot querySnapshot = await query.GetSnapshotAsync();
                                // Insert-only mode skips the record without counting it and
                                // without changing the state.
                                if (UpdateType == 0 && querySnapshot.Documents.Count > 0) continue;
                                // The key value doubles as the document id, so writing the same
                                // key again targets the same document.
                                DocumentReference docRef = db.Collection(strMainTable).Document(mainKey);
                                // SetAsync without options replaces the whole document, dropping
                                // fields absent from this record.
                                await docRef.SetAsync(dicData);
                                iSuccessCount++;
                                iState = RESULT_SUCCES;
                            }
                            catch (Exception e)
                            {
                                // The error file is recreated for each failure, so only the last
                                // error message remains in it.
                                StreamWriter sw = new StreamWriter(strFieldPath);
                                sw.WriteLine("ERROR:{0}", e.Message.Replace("\"", "'").Replace("\\", "/"));
                                sw.Close();
                                iState = RESULT_FAIL;
                            }
                            finally
                            {
                                
                            }
                        }
                    }
                    // Each successful write resets iState to RESULT_SUCCES, so a failure is
                    // reported only if no later record succeeds. Otherwise the result is the count
                    // of written records, and 0 when DataCount is 0.
                    if (iState != RESULT_FAIL)
                    {
                        iState = iSuccessCount;
                    }
                    f.Close();
                }
                else
                {
                    iState = RESULT_FAIL;
                }
            }
            else
            {
                iState = RESULT_FAIL;
            }
            return iState;
        }
        /// <summary>
        /// Converts a JSON object into nested dictionaries, recursing into objects so they are
        /// stored as Firestore maps. Arrays and scalar values are kept as Json.NET produced them.
        /// Duplicate keys cannot occur because they come from one parsed object.
        /// </summary>
        private Dictionary<string, object> deserializeToDictionary(string json)
        {
            var values = JsonConvert.DeserializeObject<Dictionary<string, object>>(json);
            var result = new Dictionary<string, object>();
            foreach (var d in values)
            {
                if (d.Value is JObject)
                {
                    result.Add(d.Key, deserializeToDictionary(d.Value.ToString()));
                }
                else
                {
                    result.Add(d.Key, d.Value);

                }
            }
            return result;
        }
        /// <summary>
        /// Applies one set of field values to every document whose key field matches, merging
        /// rather than replacing. strFilePath holds comma-separated field=value pairs, and
        /// strFieldPath receives the error message on failure. The result is the number of
        /// documents updated, 0 when none match, or RESULT_FAIL.
        /// </summary>
        public async Task<int> UpdateDataAsync(string strTableName, string strWhere, string strFilePath, string strFieldPath)
        {
            if (!strTableName.Equals("") && !strWhere.Equals("") && !strFilePath.Equals("") && !strFieldPath.Equals(""))
            {
                iState = RESULT_RUNNING;

                string strPkey = "";
                if (strWhere.Contains("pkey="))
                {
                    string[] keyval = strWhere.Split('=');
                    strPkey = keyval[1].Trim();
                }
                string[] arrUpdateData = new string[0];
                // Only the last non-blank line of the file is used. Each earlier line is
                // overwritten.
                foreach (string line in System.IO.File.ReadLines(strFilePath))
                {
                    if (!line.Trim().Equals(""))
                    {
                        arrUpdateData = line.Split(',');
                    }
                }
                Dictionary <string, object> dicUpdateData = new Dictionary<string, object>();
                foreach (string s in arrUpdateData)
                {
                    // Only the text between the first and second '=' becomes the value. Numeric
                    // (n') fields are stored as doubles, and a numeric value that does not parse
                    // is dropped rather than stored as text.
                    if (s.Contains("="))
                    {
                        if (s.Split('=')[0].Contains("n'"))
                        {
                            double parsedValue = 0;
                            bool isParsed = double.TryParse(s.Split('=')[1], out parsedValue);
                            if (isParsed)
                            {
                                // Add throws on a repeated field name. That happens before the try
                                // block, so the exception leaves the method instead of being
                                // written to the error file.
                                dicUpdateData.Add(s.Split('=')[0].Replace("n'", ""), parsedValue);
                            }
                        }
                        else
                        {
                            dicUpdateData.Add(s.Split('=')[0].Replace("n'", ""), s.Split('=')[1]);
                        }

                    }
                }

                // Every update refreshes the change date, just as inserts do.
                try { dicUpdateData["changedate"] = DateTime.Now.ToString("yyyy/MM/dd HH:mm"); } catch { dicUpdateData.Add("changedate", DateTime.Now.ToString("yyyy/MM/dd HH:mm")); }

                int iSuccessCount = 0;
                MsgForm f = new MsgForm();
                f.Show();
                f.ShowMsg("更新中...", 0);
                try
                {
                    // The key field must be among the update pairs, otherwise the update fails.
                    string mainKey = dicUpdateData[strPkey.Replace("n'", "")].ToString();
                    CollectionReference collRef = db.Collection(strTableName);
                    // For example, "n'orderno=123,status=done" with key n'orderno queries numeric
                    // orderno 123. The key field and its value are also written back as part of
                    // the merge.
                    Query query = SetQuery(collRef, strPkey + "=" + mainKey);
                    QuerySnapshot querySnapshot = await query.GetSnapshotAsync();
                    foreach (DocumentSnapshot documentSnapshot in querySnapshot.Documents)
                    {
                        // MergeAll changes only the listed fields and leaves other fields,
                        // including detail maps, untouched.
                        await documentSnapshot.Reference.SetAsync(dicUpdateData, SetOptions.MergeAll);
                        iSuccessCount++;
                        f.ShowMsg("更新中...", iSuccessCount);
                        
                    }
                    iState = RESULT_SUCCES;
                }
                catch (Exception e)
                {
                    StreamWriter sw = new StreamWriter(strFieldPath);
                    sw.WriteLine("ERROR:{0}", e.Message.Replace("\"", "'").Replace("\\", "/"));
                    sw.Close();
                    iState = RESULT_FAIL;
                }
                finally
                {
                    
                }
                // A successful run replaces RESULT_SUCCES with the number of matched documents.
                if (iState != RESULT_FAIL)
                {
                    iState = iSuccessCount;
                }
                f.Close();
            }
            else
            {
                iState = RESULT_FAIL;
            }
            return iState;
        }

        /// <summary>
        /// Exports matching documents to a CSV-like file at strFilePath, one MM line per document
        /// followed by DD and DD2 lines for its detail maps. strFieldPath is read first as the list
        /// of columns and is overwritten with the message if the query fails. The result is the
        /// number of documents read, or RESULT_FAIL.
        /// </summary>
        public async Task<int> GetCsvAsync(string strTableName, string strWhere, string strFilePath, string strFieldPath)
        {
            if (!strTableName.Equals("") && !strWhere.Equals("") && !strFilePath.Equals("") && !strFieldPath.Equals(""))
            {
                string strMainTable = "";
                string strDetailTable = "";
                string strDetailTable2 = "";
                string[] arrTableName = strTableName.Split(',');
                if (arrTableName.Length > 0)
                {
                    strMainTable = arrTableName[0].Trim();
                }
                if (arrTableName.Length > 1)
                {
                    strDetailTable = arrTableName[1].Trim();
                }
                if (arrTableName.Length > 2)
                {
                    strDetailTable2 = arrTableName[2].Trim();
                }
                string strFieldLines = "";
                // Line by line, the field file is joined with '#' and then split again. The first
                // segment lists the main columns, the second the detail columns and the third the
                // detail2 columns. After content has started, a blank line still adds a '#', which
                // gives an empty segment.
                foreach (string line in System.IO.File.ReadLines(strFieldPath))
                {
                    if (!strFieldLines.Equals(""))
                    {
                        strFieldLines += "#";
                    }
                    if (!line.Trim().Equals(""))
                    {
                        strFieldLines += line;
                    }

                }
                string[] arrFieldLines = strFieldLines.Split('#');
                string[] arrField = null;
                string[] arrDetailField = null;
                string[] arrDetailField2 = null;
                if (arrFieldLines.Length > 0)
                {
                    arrField = arrFieldLines[0].Split(',');
                }
                if (arrFieldLines.Length > 1)
                {
                    arrDetailField = arrFieldLines[1].Split(',');
                }
                if (arrFieldLines.Length > 2)
                {
                    arrDetailField2 = arrFieldLines[2].Split(',');
                }

                MsgForm f = new MsgForm();
                iState = RESULT_RUNNING;
                // Opened before the query, so the output file is truncated even when the query
                // then fails.
                StreamWriter sw = new StreamWriter(strFilePath);
                try
                {
                    CollectionReference collRef = db.Collection(strMainTable);

                    // Unlike insert and update, the caller's condition string goes straight to
                    // SetQuery, so order and limit conditions apply here.
                    Query query = SetQuery(collRef, strWhere);
                    QuerySnapshot querySnapshot = await query.GetSnapshotAsync();
                    string strData = "";
                    int iTotal = querySnapshot.Documents.Count;
                    int iCount = 0;

                    f.Show();
                    f.ShowMsg("讀取中...", iCount, iTotal);
                    foreach (DocumentSnapshot documentSnapshot in querySnapshot.Documents)
                    {
                        iCount++;
                        f.ShowMsg("讀取中...", iCount, iTotal);
                        
                        Dictionary<string, object> dicData = documentSnapshot.ToDictionary();

                        if (arrField != null)
                        {
                            // The record-type tag starts each line, and each column is appended
                            // after a comma. For example, columns "n'qty,name" on a document
                            // holding only qty 5 give "MM,5,".
                            strData = "MM";
                            foreach (string s in arrField)
                            {
                                if (!strData.Trim().Equals(""))
                                {
                                    strData += ",";
                                }
                                if (s.Contains("n'"))
                                {
                                    try
                                    {
                                        strData += dicData[s.Replace("n'", "")].ToString();
                                    }
                                    catch
                                    {
                                        // A missing numeric field is written as 0, keeping the
                                        // column count fixed.
                                        strData += "0";
                                    }
                                }
                                else
                                {
                                    try
                                    {
                                        strData += dicData[s].ToString();
                                    }
                                    catch
                                    {
                                        // A missing text field leaves the column empty. Its comma
                                        // has already been added.
                                        strData = (strData == null ? "" : strData);
                                    }
                                }
                            }
                            if (!strData.Trim().Equals(""))
                            {
                                sw.WriteLine(strData);
                            }

                        }
                        if (arrDetailField != null)
                        {
                            // Any failure in this block, such as a missing count, a missing map or
                            // a non-map value, silently ends the detail lines for this document.
                            // Lines already written stay in the file.
                            try
                            { 
                                int imaxno = 0;
                                // The number of detail maps comes from the document's imaxno
                                // field. Maps are then read by name, detail name plus 1 to imaxno,
                                // matching the keys written by InsertDataAsync.
                                if (int.TryParse(dicData["imaxno"].ToString(), out imaxno))
                                {
                                    for (int i = 0; i < imaxno; i++)
                                    {
                                        strData = "DD";
                                        // Firestore returns nested maps as Dictionary<string,
                                        // object>, which is what this cast expects.
                                        Dictionary<string, object> dicDetailData = (Dictionary <string, object>)dicData[strDetailTable + (i + 1).ToString()];
                                        foreach (string s in arrDetailField)
                                        {
                                            if (!strData.Trim().Equals(""))
                                            {
                                                strData += ",";
                                            }
                                            if (s.Contains("n'"))
                                            {
                                                try
                                                {
                                                    strData += dicDetailData[s.Replace("n'", "")].ToString();
                                                }
                                                catch
                                                {
                                                    strData += "0";
                                                }
                                            }
                                            else
                                            {
                                                try
                                                {
                                                    strData += dicDetailData[s].ToString();
                                                }
                                                catch
                                                {
                                                    strData = (strData == null ? "" : strData);
                                                }
                                            }
                                        }
                                        if (!strData.Trim().Equals(""))
                                        {
                                            sw.WriteLine(strData);
                                        }
                                    }
                                }
                            }
                            catch
                            {

                            }
                        }
                        if (arrDetailField2 != null)
                        {
                            try
                            {
                                int bimaxno = 0;
                                // The second detail set uses the bimaxno field for its count, read
                                // in the same way as imaxno above.
                                if (int.TryParse(dicData["bimaxno"].ToString(), out bimaxno))
                                {
                                    for (int i = 0; i < bimaxno; i++)
                                    {
                                        strData = "DD2";
                                        Dictionary<string, object> dicDetailData = (Dictionary<string, object>)dicData[strDetailTable2 + (i + 1).ToString()];
                                        foreach (string s in arrDetailField2)
                                        {
                                            if (!strData.Trim().Equals(""))
                                            {
                                                strData += ",";
                                            }
                                            if (s.Contains("n'"))
                                            {
                                                try
                                                {
                                                    strData += dicDetailData[s.Replace("n'", "")].ToString();
                                                }
                                                catch
                                                {
                                                    strData += "0";
                                                }
                                            }
                                            else
                                            {
                                                try
                                                {
                                                    strData += dicDetailData[s].ToString();
                                                }
                                                catch
                                                {
                                                    strData = (strData == null ? "" : strData);
                                                }
                                            }
                                        }
                                        if (!strData.Trim().Equals(""))
                                        {
                                            sw.WriteLine(strData);
                                        }
                                    }
                                }
                            }
                            catch
                            {

                            }
                        }
                    }
                    // Returns the number of documents, not the number of lines written.
                    iState = iCount;
                }
                catch (Exception e)
                {
                    // The message is written both after any partial output and into the field
                    // file, so either file can be checked for an ERROR line.
                    sw.WriteLine("ERROR:{0}", e.Message.Replace("\"", "'").Replace("\\", "/"));
                    StreamWriter swField = new StreamWriter(strFieldPath);
                    swField.WriteLine("ERROR:{0}", e.Message.Replace("\"", "'").Replace("\\", "/"));
                    swField.Close();
                    iState = RESULT_FAIL;
                }
                finally
                {
                    sw.Close();
                }
                f.Close();
            }
            else
            {
                iState = RESULT_FAIL;
            }
            return iState;
        }

        /// <summary>
        /// Writes matching documents as JSON in the same DataCount and DataItem shape that
        /// InsertDataAsync reads, plus DataResult and DataException fields. The JSON is assembled
        /// by hand line by line rather than serialized as one object. Only the output path is
        /// validated. The result is RESULT_SUCCES or RESULT_FAIL, never a count.
        /// </summary>
        public async Task<int> GetJsonDataAsync(string strTableName, string strWhere, string strFilePath)
        {
            if (!strFilePath.Equals(""))
            {
                iState = RESULT_RUNNING;
                StreamWriter sw = new StreamWriter(strFilePath);
                sw.WriteLine("{");
                try
                {
                    CollectionReference collRef = db.Collection(strTableName);

                    Query query = SetQuery(collRef, strWhere);
                    QuerySnapshot querySnapshot = await query.GetSnapshotAsync();

                    int itemCount = 0;
                    int fieldCount = 0;
                    int detailCount = 0;
                    int detailFieldCount = 0;

                    string strDetail = "";
                    // The count is written before the items, from the same snapshot that the loop
                    // enumerates.
                    sw.WriteLine("\"DataCount\":{0},", querySnapshot.Documents.LongCount());
                    sw.Write("\"DataItem\":[");
                    foreach (DocumentSnapshot documentSnapshot in querySnapshot.Documents)
                    {
                        // A comma is written only between items, so the first one has none.
                        if (itemCount != 0)
                        {
                            sw.Write(",");
                        }
                        itemCount++;
                        fieldCount = 0;
                        detailCount = 0;
                        strDetail = "";
                        sw.Write("{");
                        Dictionary<string, object> dicData = documentSnapshot.ToDictionary();

                        foreach (var pair in dicData)
                        {
                            // Map-valued fields are recognised by their type. All of them go
                            // into a single DataDetail array whatever their key, so the
                            // "dt1"-style keys and the split between detail and detail2 are not
                            // kept.
                            if (pair.Value is Dictionary<string, object>)
                            {
                                if (detailCount != 0)
                                {
                                    strDetail += ",";
                                }
                                detailCount++;
                                detailFieldCount = 0;
                                strDetail += "{";
                                Dictionary<string, object> dicDetail = (Dictionary<string, object>)pair.Value;
                                foreach (var detailpair in dicDetail)
                                {
                                    if (detailFieldCount != 0)
                                    {
                                        strDetail += ",";
                                    }
                                    detailFieldCount++;
                                    // String values are quoted and escaped. Numbers, booleans, null
                                    // and other values are written in their JSON form.
                                    if(detailpair.Value is string)
                                        strDetail += "\""+detailpair.Key + "\":" + JsonConvert.ToString((string)detailpair.Value);
                                    else
                                        strDetail += "\"" + detailpair.Key + "\":" + JsonConvert.SerializeObject(detailpair.Value);
                                }
                                strDetail += "}";
                            }
                            else
                            {
                                if (fieldCount != 0)
                                {
                                    sw.Write(",");
                                }
                                fieldCount++;
                                // JsonConvert.ToString quotes and escapes the string. Other values
                                // go through SerializeObject so numbers and booleans stay
                                // unquoted. Keys are written as they are.
                                if (pair.Value is string)
                                {
                                    sw.Write("\"{0}\":{1}", pair.Key, JsonConvert.ToString((string)pair.Value));
                                }
                                else
                                {
                                    sw.Write("\"{0}\":{1}", pair.Key, JsonConvert.SerializeObject(pair.Value));
                                }
                            }
                        }
                        sw.Write(",");
                        // Every item gets a DataDetail array, which is empty when the document
                        // holds no maps.
                        sw.Write("\"DataDetail\":[{0}]", strDetail);
                        sw.Write("}");
                    }
                    sw.WriteLine("],");
                    // "0000" marks success, and "9999" on the failure path below marks an error.
                    sw.WriteLine("\"DataResult\":\"0000\",");
                    sw.WriteLine("\"DataException\":\"\"");
                    iState = RESULT_SUCCES;

                }
                catch (Exception e)
                {
                    sw.WriteLine("\"DataResult\":\"9999\",");
                    // Quotes become apostrophes and backslashes become slashes so the message
                    // stays a valid JSON string without escaping.
                    sw.WriteLine("\"DataException\":\"{0}\"", e.Message.Replace("\"", "'").Replace("\\", "/"));
                    iState = RESULT_FAIL;
                }
                finally
                {
                    // The closing brace and Close run on both paths, so the file is always
                    // flushed.
                    sw.WriteLine("}");
                    sw.Close();
                }
            }
            else
            {
                iState = RESULT_FAIL;
            }
            return iState;
        }
        /// <summary>
        /// Writes matching documents as XML, with each field as an element named by its key and
        /// each map field as a DataDetail element holding its entries. Unlike the other methods, it
        /// does not validate its arguments. The result is RESULT_SUCCES or RESULT_FAIL, not a
        /// count.
        /// </summary>
        public async Task<int> GetXmlDataAsync(string strTableName, string strWhere, string strFilePath)
        {
            iState = RESULT_RUNNING;
            StreamWriter sw = new StreamWriter(strFilePath);
            try
            {
                CollectionReference collRef = db.Collection(strTableName);

                Query query = SetQuery(collRef, strWhere);
                QuerySnapshot querySnapshot = await query.GetSnapshotAsync();


                // The declaration and root element share one line with the count, and each
                // DataItem then takes its own line.
                sw.Write("<?xml version='1.0' encoding='UTF-8'?>");
                sw.Write("<Data xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>");
                sw.WriteLine("<DataCount>{0}</DataCount>", querySnapshot.Documents.LongCount());
                foreach (DocumentSnapshot documentSnapshot in querySnapshot.Documents)
                {

                    sw.Write("<DataItem>");
                    Dictionary<string, object> dicData = documentSnapshot.ToDictionary();

                    foreach (var pair in dicData)
                    {

                        // Map fields are detected by type. Nested maps deeper than one level go
                        // through ToString and are not expanded.
                        if (pair.Value is Dictionary<string, object>)
                        {
                            sw.Write("<DataDetail>");
                            Dictionary<string, object> dicDetail = (Dictionary<string, object>)pair.Value;
                            foreach (var detailpair in dicDetail)
                            {
                                // SecurityElement.Escape replaces the XML special characters in
                                // the value. A null value gives an empty element.
                                sw.Write("<{0}>{1}</{0}>", detailpair.Key, SecurityElement.Escape(detailpair.Value?.ToString()));
                            }
                            sw.Write("</DataDetail>");
                        }
                        else
                        {
                            sw.Write("<{0}>{1}</{0}>", pair.Key, SecurityElement.Escape(pair.Value?.ToString()));
                        }
                    }
                    sw.WriteLine("</DataItem>");
                }
                sw.WriteLine("</Data>");

                iState = RESULT_SUCCES;

            }
            catch (Exception e)
            {
                // On failure the plain-text message follows whatever XML was already written.
                sw.WriteLine("Exception: " + e.Message);
                iState = RESULT_FAIL;
            }
            finally
            {
                sw.Close();
            }
            return iState;
        }

        /// <summary>
        /// Deletes every document matching the conditions, one call per document. strFilePath is
        /// written only on failure, as a small JSON object with DataResult 9999. Success returns
        /// RESULT_SUCCES rather than the number deleted.
        /// </summary>
        public async Task<int> DeleteDataAsync(string strTableName, string strWhere, string strFilePath)
        {
            if (!strTableName.Equals("") && !strWhere.Equals("") && !strFilePath.Equals(""))
            {
                iState = RESULT_RUNNING;
                
                MsgForm f = new MsgForm();
                try
                {
                    f.Show();
                    f.ShowMsg("更新中...", 0);
                    CollectionReference collRef = db.Collection(strTableName);

                    Query query = SetQuery(collRef, strWhere);
                    QuerySnapshot querySnapshot = await query.GetSnapshotAsync();
                    int iTotal = querySnapshot.Documents.Count;
                    int iCount = 0;

                    f.Show();
                    f.ShowMsg("刪除中...", iCount, iTotal);

                    // Deletes are sequential and not batched. If one throws, earlier deletes stay
                    // done and later ones are not attempted.
                    foreach (var queryResult in querySnapshot.Documents)
                    {
                        iCount++;
                        f.ShowMsg("刪除中...", iCount, iTotal);
                        await queryResult.Reference.DeleteAsync();
                        
                    }
                    iState = RESULT_SUCCES;
                }
                catch (Exception e)
                {
                    iState = RESULT_FAIL;
                    StreamWriter sw = new StreamWriter(strFilePath);
                    sw.WriteLine("{");
                    sw.WriteLine("\"DataResult\":\"9999\",");
                    sw.WriteLine("\"DataException\":\"{0}\"", e.Message.Replace("\"", "'").Replace("\\", "/"));
                    sw.WriteLine("}");
                    sw.Close();
                    iState = RESULT_FAIL;
                }
                finally
                {
                    
                }
                f.Close();
            }
            else
            {
                iState = RESULT_FAIL;
            }
            return iState;
        }
        /// <summary>
        /// Builds a query from comma-separated conditions. A field prefixed with n' is compared as
        /// a double, and a value that does not parse drops that condition silently. Other fields
        /// are compared as strings. Field names and values are not trimmed, so spaces become part
        /// of them.
        /// </summary>
        private Query SetQuery(CollectionReference collRef, string strWhere)
        {
            Query query = collRef;
            // These two filters always come first, so a query only sees documents carrying this
            // instance's application id and api key.
            query = query.WhereEqualTo("application_id", application_id);
            query = query.WhereEqualTo("api_key", api_key);
            // Commas always separate conditions, so a value cannot contain a comma.
            foreach (string w in strWhere.Split(','))
            {

                // Two-character operators are checked before single ones. For example,
                // "n'price>=100" has its '>' removed to become "n'price=100", then splits into the
                // field and the value 100.
                if (w.Contains(">="))
                {
                    string[] condition = w.Replace(">", "").Split('=');

                    if (condition[0].Contains("n'"))
                    {
                        double parsedValue = 0;
                        bool isParsed = double.TryParse(condition[1], out parsedValue);
                        if (isParsed)
                        {
                            query = query.WhereGreaterThanOrEqualTo(condition[0].Replace("n'", ""), parsedValue);
                        }
                    }
                    else
                    {
                        // Without n' the value stays a string, so "10" and 10 do not match each
                        // other.
                        query = query.WhereGreaterThanOrEqualTo(condition[0], condition[1]);
                    }

                }
                else if (w.Contains("<="))
                {
                    string[] condition = w.Replace("<", "").Split('=');
                    if (condition[0].Contains("n'"))
                    {
                        double parsedValue = 0;
                        bool isParsed = double.TryParse(condition[1], out parsedValue);
                        if (isParsed)
                        {
                            query = query.WhereLessThanOrEqualTo(condition[0].Replace("n'", ""), parsedValue);
                        }
                    }
                    else
                    {
                        query = query.WhereLessThanOrEqualTo(condition[0], condition[1]);
                    }
                }
                else if (w.Contains(">"))
                {
                    // Split on '>' keeps only the text before a second '>' as the value.
                    string[] condition = w.Split('>');
                    if (condition[0].Contains("n'"))
                    {
                        double parsedValue = 0;
                        bool isParsed = double.TryParse(condition[1], out parsedValue);
                        if (isParsed)
                        {
                            query = query.WhereGreaterThan(condition[0].Replace("n'", ""), parsedValue);
                        }
                    }
                    else
                    {
                        query = query.WhereGreaterThan(condition[0], condition[1]);
                    }
                }
                else if (w.Contains("<"))
                {
                    string[] condition = w.Split('<');
                    if (condition[0].Contains("n'"))
                    {
                        double parsedValue = 0;
                        bool isParsed = double.TryParse(condition[1], out parsedValue);
                        if (isParsed)
                        {
                            query = query.WhereLessThan(condition[0].Replace("n'", ""), parsedValue);
                        }
                    }
                    else
                    {
                        query = query.WhereLessThan(condition[0], condition[1]);
                    }
                }
                else if (w.Contains("="))
                {
                    string[] condition = w.Split('=');
                    // "order=name" sorts ascending and "order=name desc" sorts descending. Any n'
                    // marker is stripped here because ordering needs no type.
                    if (condition[0].Trim().Equals("order"))
                    {
                        if (condition[1].Contains(" desc"))
                        {
                            query = query.OrderByDescending(condition[1].Replace("n'", "").Replace(" desc", "").Trim());
                        }
                        else
                        {
                            query = query.OrderBy(condition[1].Replace("n'", "").Trim());
                        }
                    }
                    else if(condition[0].Trim().Equals("limit"))
                    {
                        // "limit=10" caps the result count, and a non-integer value is ignored.
                        int parsedValue = 0;
                        bool isParsed = int.TryParse(condition[1], out parsedValue);
                        if (isParsed)
                        {
                            query = query.Limit(parsedValue);
                        }
                    }
                    else if (condition[0].Contains("n'"))
                    {
                        // Numeric equality, the form that InsertDataAsync and UpdateDataAsync
                        // build for the key lookup.
                        double parsedValue = 0;
                        bool isParsed = double.TryParse(condition[1], out parsedValue);
                        if (isParsed)
                        {
                            query = query.WhereEqualTo(condition[0].Replace("n'", ""), parsedValue);
                        }
                    }
                    else
                    {
                        // A condition with none of the operators is skipped entirely.
                        query = query.WhereEqualTo(condition[0], condition[1]);
                    }
                }
            }
            // With an empty condition string, the query holds just the application id and api key
            // filters.
            return query;
        }
    }
}
