/*
 * Runs one Firestore operation chosen on the command line and ends the process with an exit code.
 * MainForm reads up to five positional arguments, checks the database state when the form loads,
 * and sends the operation code to a matching DpFirestore call. Each branch of the load path
 * finishes through Environment.Exit, so the near-empty form is never used interactively.
 * DpFirestoreWhere gathers where-conditions as parallel comma-separated key and value strings, one
 * pair per operator and per text or number kind. MsgForm is a borderless progress window whose
 * cancel button ends the process.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using System.Threading.Tasks;
using Google.Cloud.Firestore;

using System.IO;
using Newtonsoft.Json;


namespace FireStoreExe
{
    /// <summary>
    /// Each operator has four strings: text keys, text values, numeric keys and numeric values. The
    /// nth entry of a key list pairs with the nth entry of its value list. For example,
    /// setEqual("name", "Ann") followed by setEqual("city", "Taipei") leaves strEqual as
    /// "name,city" and strEqualVal as "Ann,Taipei".
    /// </summary>
    internal class DpFirestoreWhere
    {
        /// <summary>
        /// Empties all twenty lists so the instance can be reused for a new query. Afterwards the
        /// next setter starts its list again without a leading comma.
        /// </summary>
        public void Clear()
        {
            strEqual = "";
            strEqualVal = "";
            numEqual = "";
            numEqualVal = "";
            strGreaterThan = "";
            strGreaterThanVal = "";
            numGreaterThan = "";
            numGreaterThanVal = "";
            strGreaterThanOrEqualTo = "";
            strGreaterThanOrEqualToVal = "";
            numGreaterThanOrEqualTo = "";
            numGreaterThanOrEqualToVal = "";
            strLessThan = "";
            strLessThanVal = "";
            numLessThan = "";
            numLessThanVal = "";
            strLessThanOrEqualTo = "";
            strLessThanOrEqualToVal = "";
            numLessThanOrEqualTo = "";
            numLessThanOrEqualToVal = "";
        }

        #region Equal
        //-----------------------------------------------------------------------------
        public void setEqual(string strKey, string strVal)
        {
            // A comma goes in only when the key list already holds something, so the first key
            // never gets a leading comma.
            if (!strEqual.Trim().Equals(""))
            {
                strEqual += ",";
            }

            // The value list takes a comma whenever the key list did, so the two lists stay in
            // step even when a value is empty or blank.
            if (!strEqual.Trim().Equals(""))
            {
                strEqualVal += ",";
            }

            strEqual += strKey;
            strEqualVal += strVal;
        }
        //--------------------------------------------------------------------------------
        public void setEqual(string numKey, double numVal)
        {
            // Here each list checks its own contents. A formatted double is never empty, so both
            // lists gain a comma on the same calls and stay aligned. For example, setEqual("age",
            // 30) then setEqual("score", 1.5) gives numEqual "age,score" and numEqualVal "30,1.5".
            if (!numEqual.Trim().Equals(""))
            {
                numEqual += ",";
            }

            if (!numEqualVal.Trim().Equals(""))
            {
                numEqualVal += ",";
            }

            numEqual += numKey;
            // Numbers are written in the invariant culture, so a decimal comma never reads as a
            // list separator.
            numEqualVal += numVal.ToString(CultureInfo.InvariantCulture);
        }
        #endregion
        //
        //
        #region GreaterThan
        //=============================================================================
        public void setGreaterThan(string strKey, string strVal)
        {
            if (!strGreaterThan.Trim().Equals(""))
            {
                strGreaterThan += ",";
            }

            // As in setEqual, the value comma depends on the key list rather than on the value
            // list.
            if (!strGreaterThan.Trim().Equals(""))
            {
                strGreaterThanVal += ",";
            }

            strGreaterThan += strKey;
            strGreaterThanVal += strVal;
        }
        //--------------------------------------------------------------------------------
        public void setGreaterThan(string numKey, double numVal)
        {
            // Numeric keys and values use lists of their own, kept apart from the text lists of
            // the same operator.
            if (!numGreaterThan.Trim().Equals(""))
            {
                numGreaterThan += ",";
            }

            if (!numGreaterThanVal.Trim().Equals(""))
            {
                numGreaterThanVal += ",";
            }

            numGreaterThan += numKey;
            numGreaterThanVal += numVal.ToString(CultureInfo.InvariantCulture);
        }
        //
        #endregion
        //
        //
        #region GreaterThanOrEqualTo
        //=============================================================================
        public void setGreaterThanOrEqualTo(string strKey, string strVal)
        {
            if (!strGreaterThanOrEqualTo.Trim().Equals(""))
            {
                strGreaterThanOrEqualTo += ",";
            }

            // The value separator again follows the key list, so a blank value still takes its
            // slot.
            if (!strGreaterThanOrEqualTo.Trim().Equals(""))
            {
                strGreaterThanOrEqualToVal += ",";
            }

            strGreaterThanOrEqualTo += strKey;
            strGreaterThanOrEqualToVal += strVal;
        }
        //--------------------------------------------------------------------------------
        public void setGreaterThanOrEqualTo(string numKey, double numVal)
        {
            if (!numGreaterThanOrEqualTo.Trim().Equals(""))
            {
                numGreaterThanOrEqualTo += ",";
            }

            // Uses the same own-list check as the other numeric setters.
            if (!numGreaterThanOrEqualToVal.Trim().Equals(""))
            {
                numGreaterThanOrEqualToVal += ",";
            }

            numGreaterThanOrEqualTo += numKey;
            numGreaterThanOrEqualToVal += numVal.ToString(CultureInfo.InvariantCulture);
        }
        #endregion
        //
        //
        #region LessThan
        //=============================================================================
        public void setLessThan(string strKey, string strVal)
        {
            if (!strLessThan.Trim().Equals(""))
            {
                strLessThan += ",";
            }

            // The comma for the value list is decided by the key list.
            if (!strLessThan.Trim().Equals(""))
            {
                strLessThanVal += ",";
            }

            strLessThan += strKey;
            strLessThanVal += strVal;
        }
        //--------------------------------------------------------------------------------
        public void setLessThan(string numKey, double numVal)
        {
            if (!numLessThan.Trim().Equals(""))
            {
                numLessThan += ",";
            }

            if (!numLessThanVal.Trim().Equals(""))
            {
                numLessThanVal += ",";
            }

            numLessThan += numKey;
            numLessThanVal += numVal.ToString(CultureInfo.InvariantCulture);
        }
        //
        #endregion
        //
        //
        #region LessThanOrEqualTo
        //=============================================================================
        public void setLessThanOrEqualTo(string strKey, string strVal)
        {
            if (!strLessThanOrEqualTo.Trim().Equals(""))
            {
                strLessThanOrEqualTo += ",";
            }

            // Follows the same pairing rule as the other text setters: the key list decides the
            // value comma.
            if (!strLessThanOrEqualTo.Trim().Equals(""))
            {
                strLessThanOrEqualToVal += ",";
            }

            strLessThanOrEqualTo += strKey;
            strLessThanOrEqualToVal += strVal;
        }
        //--------------------------------------------------------------------------------
        public void setLessThanOrEqualTo(string numKey, double numVal)
        {
            if (!numLessThanOrEqualTo.Trim().Equals(""))
            {
                numLessThanOrEqualTo += ",";
            }

            // Because the value is a formatted number, this check agrees with the key-list check
            // on every call.
            if (!numLessThanOrEqualToVal.Trim().Equals(""))
            {
                numLessThanOrEqualToVal += ",";
            }

            numLessThanOrEqualTo += numKey;
            numLessThanOrEqualToVal += numVal.ToString(CultureInfo.InvariantCulture);
        }
        #endregion

        //---------------
        public string strEqual = "";
        /// <summary>
        /// All lists start as empty strings, never null, so the Trim calls in the setters always
        /// have a string to work on.
        /// </summary>
        public string strEqualVal = "";
        public string numEqual = "";
        public string numEqualVal = "";
        //
        public string strGreaterThan = "";
        public string strGreaterThanVal = "";
        public string numGreaterThan = "";
        public string numGreaterThanVal = "";

        public string strGreaterThanOrEqualTo = "";
        public string strGreaterThanOrEqualToVal = "";
        public string numGreaterThanOrEqualTo = "";
        public string numGreaterThanOrEqualToVal = "";
        //
        public string strLessThan = "";
        public string strLessThanVal = "";
        public string numLessThan = "";
        public string numLessThanVal = "";

        public string strLessThanOrEqualTo = "";
        public string strLessThanOrEqualToVal = "";
        public string numLessThanOrEqualTo = "";
        public string numLessThanOrEqualToVal = "";
    }
    ////
    ////
    public class MainForm : Form
    {
        /// <summary>
        /// These hold the command-line arguments after trimming. They are passed unchanged to the
        /// DpFirestore calls.
        /// </summary>
        private string strQueryType = "";
        private string strTableName = "";
        private string strWhere = "";
        private string strFilePath = "";
        private string strFieldPath = "";
        /// <summary>
        /// Created only once the load handler sees a non-empty operation code.
        /// </summary>
        private DpFirestore dpFirestore = null;
        private System.ComponentModel.IContainer components = null;

        //=================================================================
        public MainForm()
        {
            InitializeComponent();
        }
        //
        //-----
        public MainForm(string[] args)
        {
            // Arguments are positional: code, collection, where, file path, field path. A missing
            // or null argument leaves its field empty. For example, args {"r", " Users ", "x"}
            // gives strQueryType "R", strTableName "users" and strWhere "x", with the file path
            // and field path empty.
            InitializeComponent();

            // strQueryType
            if (args.Length > 0 && args[0] != null)
            {
                // Upper-casing lets a lowercase code such as "c1" match the upper-case codes in
                // QueryExecAsync.
                strQueryType = args[0].ToUpper().Trim(); //C R U D
            }
            else
            {
                strQueryType = "";
            }

            // strTableName
            if (args.Length > 1 && args[1] != null)
            {
                // Collection names are always lower-cased, so "Users" and "users" reach the same
                // path.
                strTableName = args[1].ToLower().Trim(); //collection Path
            }
            else
            {
                strTableName = "";
            }

            // strWhere
            if (args.Length > 2 && args[2] != null)
            {
                strWhere = args[2].Trim(); //get by Where
            }
            else
            {
                strWhere = "";
            }

            // strFilePath
            if (args.Length > 3 && args[3] != null)
            {
                strFilePath = args[3].Trim(); //in and out
            }
            else
            {
                strFilePath = "";
            }

            // strFieldPath
            if (args.Length > 4 && args[4] != null)
            {
                strFieldPath = args[4].Trim(); //select
            }
            else
            {
                strFieldPath = "";
            }
        }
        //
        //------
        private async void MainForm_LoadAsync(object sender, EventArgs e)
        {

            // An empty code exits with -3 before any Firestore object is made. A database state
            // other than RESULT_SUCCES exits with -2.
            if (!strQueryType.Equals(""))
            {
                dpFirestore = new DpFirestore();

                int iResult = dpFirestore.GetDbState();
                if (iResult == DpFirestore.RESULT_SUCCES)
                {
                    // QueryExecAsync ends the process itself, so nothing after this await runs on
                    // the normal path.
                    await QueryExecAsync();
                }
                else
                {
                    System.Environment.Exit(-2);
                }
            }
            else
            {
                System.Environment.Exit(-3);
            }

        }
        //
        //
        private async Task QueryExecAsync()
        {
            // RESULT_FAIL stays in place when strQueryType is none of the known codes, which
            // sends the run to the -1 exit below.
            int iResult = DpFirestore.RESULT_FAIL;
            //
            if (strQueryType.Equals("C"))
            {
                // "C" and "C0" both insert with type 0, while "C1" passes 1. The number goes to
                // InsertDataAsync as its last argument.
                iResult = await InsertDataFlow(0);
            }
            else if (strQueryType.Equals("C0"))
            {
                iResult = await InsertDataFlow(0);
            }
            else if (strQueryType.Equals("C1"))
            {
                iResult = await InsertDataFlow(1);
            }
            else if (strQueryType.Equals("R"))
            {
                // "R" writes CSV and is the only read that also receives the field path.
                iResult = await ReadCsvDataFlowAsync();
            }
            else if (strQueryType.Equals("RJ"))
            {
                iResult = await ReadJsonDataFlowAsync();
            }
            else if (strQueryType.Equals("RX"))
            {
                iResult = await ReadXmlDataFlowAsync();
            }
            else if (strQueryType.Equals("U"))
            {
                iResult = await UpdateDataFlowAsync();
            }
            else if (strQueryType.Equals("D"))
            {
                iResult = await DeleteDataFlowAsync();
            }
            //
            if (iResult >= DpFirestore.RESULT_SUCCES)
            {
                System.Environment.Exit(iResult);
            }
            else
            {
                System.Environment.Exit(DpFirestore.RESULT_FAIL);
            }
        }
        //
        //====
        private async Task<int> InsertDataFlow(int UpdateType)
        {
            // Passes all five stored arguments plus the insert type chosen in QueryExecAsync.
            return await dpFirestore.InsertDataAsync(strTableName, strWhere, strFilePath, strFieldPath, UpdateType);
        }

        //R
        private async Task<int> ReadCsvDataFlowAsync()
        {
            return await dpFirestore.GetCsvAsync(strTableName, strWhere, strFilePath, strFieldPath);
        }
        private async Task<int> ReadJsonDataFlowAsync()
        {
            // The JSON and XML reads receive no field path.
            return await dpFirestore.GetJsonDataAsync(strTableName, strWhere, strFilePath);
        }
        private async Task<int> ReadXmlDataFlowAsync()
        {
            return await dpFirestore.GetXmlDataAsync(strTableName, strWhere, strFilePath);
        }
        //
        //U
        private async Task<int> UpdateDataFlowAsync()
        {
            // Update gets the field path along with the collection, where and file arguments.
            return await dpFirestore.UpdateDataAsync(strTableName, strWhere, strFilePath, strFieldPath);
        }
        //
        //D
        private async Task<int> DeleteDataFlowAsync()
        {
            // Delete receives the collection, where and file path but no field path.
            return await dpFirestore.DeleteDataAsync(strTableName, strWhere, strFilePath);
        }
        //
        #region Windows
        //=============================================================================
        protected override void Dispose(bool disposing)
        {
            // Disposes the component container only on an explicit dispose, and only if one was
            // ever created.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        //
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(152, 0);
            this.Name = "MainForm";
            this.Text = "Firestore主視窗";
            this.Load += new System.EventHandler(this.MainForm_LoadAsync);
            this.ResumeLayout(false);

        }
        #endregion
    }
    //
    //
    //================================================================================
    public class MsgForm : Form
    {
        /// <summary>
        /// A Button serves as the message display. It fills the window and has no click handler.
        /// </summary>
        private System.Windows.Forms.Button txtMsg;
        private System.Windows.Forms.Button btnCancel;
        private System.ComponentModel.IContainer components = null;

        //================================================================================
        public MsgForm()
        {
            InitializeComponent();
        }
        //
        //---
        public void ShowMsg(string strMsg, int iCount)
        {
            // For example, ShowMsg("Reading", 3) shows "Reading(3)".
            txtMsg.Text = strMsg + "(" + iCount.ToString() + ")";
        }
        //
        public void ShowMsg(string strMsg, int iCount, int iTotal)
        {
            // For example, ShowMsg("Reading", 3, 10) shows "Reading(3/10)".
            txtMsg.Text = strMsg + "(" + iCount.ToString() + "/" + iTotal.ToString() + ")";
        }
        //
        #region Windows
        //================================================================================
        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Cancel ends the whole process at once with -1, whatever work is still running.
            System.Environment.Exit(-1);
        }
        //
        //---
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds a 372 by 186 borderless window, centered on screen, with no icon, maximize or
        /// minimize box. The message fills the top and a 36-pixel cancel button sits at the bottom.
        /// </summary>
        private void InitializeComponent()
        {
            this.txtMsg = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // txtMsg
            // 
            this.txtMsg.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.txtMsg.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtMsg.Font = new System.Drawing.Font("新細明體", 13.8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(136)));
            this.txtMsg.Location = new System.Drawing.Point(0, 0);
            this.txtMsg.Name = "txtMsg";
            this.txtMsg.Size = new System.Drawing.Size(372, 150);
            this.txtMsg.TabIndex = 1;
            this.txtMsg.Text = "msg";
            this.txtMsg.UseVisualStyleBackColor = false;
            // 
            // btnCancel
            // 
            this.btnCancel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.btnCancel.Location = new System.Drawing.Point(0, 150);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(372, 36);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "取消";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // MsgForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(372, 186);
            this.Controls.Add(this.txtMsg);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MsgForm";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "訊息視窗";
            this.ResumeLayout(false);

        }
        #endregion
    }
}
