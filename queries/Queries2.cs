/*
 * Static data-access calls over the Autoprov tables. Saves build a list of FieldValue pairs that
 * SQL2.SaveRow writes into the row keyed by GUID, and reads build a where-clause string for the
 * SQL2 select helpers. Params are stored per scheme and type. Customer-encrypted params are kept
 * AES-encrypted in params_enc unless the scheme is in a fixed GUID list, and getParams and
 * getParams_DT decrypt on read under the same list test. getParamValue layers customer params over
 * scheme params over template defaults. Messages are topped up from a base configuration file in
 * the running web application's App_Data before they are listed, so listing them needs a current
 * HttpContext.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

public partial class Queries2
{
    public partial class PollMessages
    {
        /// <summary>
        /// Writes the display settings of one enumerated message into the EnumeratedMessages row
        /// keyed by MessageEditorGUID. Position is stored as its integer value.
        /// </summary>
        private static bool SaveMessage(string MessageEditorGUID, string Message, int Width, int Height, int Modal, int FadeInMS, int FormBorder, AutoprovConsts.Intern.MessagePosition Position, int TopMost)
        {
            System.Collections.ArrayList _sf = new System.Collections.ArrayList();
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Message", Message));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Width", Width));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Height", Height));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Modal", Modal));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("FadeInMS", FadeInMS));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("FormBorder", FormBorder));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Position", (int)Position));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("TopMost", TopMost));

            return HelpersObnorelPublic.SQL2.SaveRow(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.EnumeratedMessages), _sf, "GUID", MessageEditorGUID, false);
        }

        /// <summary>
        /// Finds the newest PollMessages row of the given level and returns the EnumeratedMessages
        /// row it points to, or null when there is none. The level sets how specific the match is:
        /// Scheme needs an empty group and account, Group needs an empty account and ignores the
        /// scheme, and User matches the account alone. Example: a scheme has rows from January
        /// (older) and February (newer), plus a March row that carries a group. The Scheme level
        /// skips the March row and returns newer.
        /// </summary>
        public static System.Data.DataRow GetLastMessage(AutoprovConsts.Intern.MessageLevel messageLevel, string schemeGUID, string groupGUID, string accountGUID)
        {
            System.Text.StringBuilder _sb = new System.Text.StringBuilder();
            if (messageLevel == AutoprovConsts.Intern.MessageLevel.Scheme)
            {
                _sb.AppendFormat("SchemeGUID='{0}' AND GroupGUID='' AND AccountGUID=''", (schemeGUID ?? "").Replace("'", "''"));
            }
            else if (messageLevel == AutoprovConsts.Intern.MessageLevel.Group)
            {
                _sb.AppendFormat("GroupGUID='{0}' AND AccountGUID=''", (groupGUID ?? "").Replace("'", "''"));
            }
            else if (messageLevel == AutoprovConsts.Intern.MessageLevel.User)
            {
                _sb.AppendFormat("AccountGUID='{0}'", (accountGUID ?? "").Replace("'", "''"));
            }

            // The ORDER BY is appended to the where text so that the scalar select yields the
            // newest row's editor GUID. A level outside the three leaves the text with the ORDER
            // BY alone.
            _sb.Append(" ORDER BY CreatedDate DESC");

            // First select last record for specified options
            string messageEditorGUID = Conversions.ToString(HelpersObnorelPublic.SQL2.SELECT_SCALAR_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.PollMessages), "MessageEditorGUID", _sb.ToString(), typeof(string)));

            System.Data.DataRow _dr = null;
            // Compare > 0 holds for any non-empty string, so a missing or empty editor GUID leaves
            // _dr null.
            if (string.Compare(messageEditorGUID, "") > 0)
            {
                _dr = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.EnumeratedMessages), messageEditorGUID, "GUID", "");
            }
            return _dr;
        }
    }

    /// <summary>
    /// Reads and writes scheme params. Several rows may exist per scheme and type, distinguished by
    /// the active and Deleted flags.
    /// </summary>
    public class Params
    {
        /// <summary>
        /// Resolved once, when the class is first used, and shared by getParams.
        /// </summary>
        private static string tableNameParams = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Params);

        public Params()
        { }

        /// <summary>
        /// Inserts or updates the Params row keyed by paramsGUID. Only SchemeParams get
        /// deactivation on an active save; several active CustomerEncryptedParams rows can
        /// therefore coexist. Deleted is in the field list only when saveDeleted is set.
        /// </summary>
        public static bool Save(String paramsGUID, String schemeGUID, int active, AutoprovConsts.ParamsTypes paramsType, String lcid, String @params, int messageType, int deleted, bool saveDeleted)
        {
            // If exist any other rows with same params Type, deactivate these...
            if (paramsType == AutoprovConsts.ParamsTypes.SchemeParams & active == 1)
            {
                // This runs before SaveRow, so the row being saved, if it already exists, is also
                // set to 0 here and then restored by the active field written below.
                String cmd = String.Format("UPDATE {0} SET active=0 WHERE SchemeGUID='{1}' AND ParamsType={2}", HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Params), (schemeGUID ?? "").Replace("'", "''"), (int)paramsType);
                HelpersObnorelPublic.SQL2.ExecuteCommand(cmd);
            }

            // Check if encryption is ok
            bool encryptionOK = new System.Collections.Generic.List<string>{"b322dfe869b24ebda9ec81f9d7f716fb", "99fc8b4d1ae04fee884767fd8e309c85", "0fa832d112ac419c948bfb9d17b201b3", "b75d35768dc24336b11471279352f819", "b930c6888f6146d38a02f6527aecc94b", "6e094e211d3249329c60c69ca51283d6", "8cdf328076e648b7a86f9ac2ec9d240b", "d9b7a10cad084396b91e1987447377b9", "afe134ce7aeb422fae7d1befa9b9eb13", "e9a06be042034f458c57b45e3be4ec9d", "973d69c961174d7796d2042fb6ada20c", "52d6b4a076e845b8b87154542a5de815" }.Find(x => HelpersObnorelPublic.Common.StringsEqual(x, schemeGUID)) == null;

            System.Collections.ArrayList _sf = new System.Collections.ArrayList();
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("GUID", paramsGUID));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("SchemeGUID", schemeGUID));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("active", active));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("paramsType", (int)paramsType));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("lcid", lcid));
            // encryptionOK is false for a scheme GUID found in the fixed list above (via
            // StringsEqual), so those schemes keep customer params as plain text. Every other
            // param type is stored plain as well.
            bool encrypt = paramsType == AutoprovConsts.ParamsTypes.CustomerEncryptedParams & encryptionOK;
            // Encrypted params are kept in params_enc alone
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("params", encrypt ? "" : @params));
            // When encrypting, params is written empty and params_enc holds the AES string made
            // with the database internal key; the read methods decrypt it with the same key.
            if (encrypt)
            {
                _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("params_enc", AutoprovLibs.v2017.Cloud.AESCrypto.Encryption.String2String(@params, Conversions.ToString(AutoprovLibs.v2017.Cloud.AES_Encryption_DATABASE_INTERNAL_KEY))));
            }
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("messageType", messageType));
            // Without saveDeleted the Deleted column is not part of the save at all.
            if (saveDeleted)
            {
                _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Deleted", deleted));
            }

            return HelpersObnorelPublic.SQL2.SaveRow(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Params), _sf, "GUID", paramsGUID, false);
        }

        /// <summary>
        /// Returns all rows of one params type, narrowed to one scheme when schemeGUID is non-empty
        /// and to undeleted rows unless deletedParams is set. It adds a boolActive column that
        /// mirrors active. Unless the scheme is in the fixed list, every row that has a params_enc
        /// value gets its params overwritten with the decrypted text.
        /// </summary>
        public static System.Data.DataTable getParams_DT(String schemeGUID, AutoprovConsts.ParamsTypes paramsType, bool deletedParams)
        {
            String sqlCommand = "";
            sqlCommand = "SELECT * FROM " + HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Params);
            sqlCommand += " WHERE paramsType=" + Conversions.ToString((int)paramsType);

            // Compare > 0 holds for any non-empty string; a null or empty schemeGUID leaves the
            // scheme filter out.
            if (string.Compare(schemeGUID, "", false) > 0)
            {
                sqlCommand += " AND SchemeGUID='" + schemeGUID.Replace("'", "''") + "'";
            }

            if (!deletedParams)
            {
                sqlCommand += " AND Deleted=0";
            }

            System.Data.DataTable dt = HelpersObnorelPublic.SQL2.GetDataTable(sqlCommand);

            // Populate it
            dt.Columns.Add(new System.Data.DataColumn("boolActive", typeof(Boolean)));
            foreach (System.Data.DataRow dr in dt.Rows)
            {
                // Conversions.ToBoolean turns a stored 0 into false and any other number into
                // true.
                dr["boolActive"] = Conversions.ToBoolean(dr["active"]);
            }

            bool encryptionOK = new System.Collections.Generic.List<string>{"b322dfe869b24ebda9ec81f9d7f716fb", "99fc8b4d1ae04fee884767fd8e309c85", "0fa832d112ac419c948bfb9d17b201b3", "b75d35768dc24336b11471279352f819", "b930c6888f6146d38a02f6527aecc94b", "6e094e211d3249329c60c69ca51283d6", "8cdf328076e648b7a86f9ac2ec9d240b", "d9b7a10cad084396b91e1987447377b9", "afe134ce7aeb422fae7d1befa9b9eb13", "e9a06be042034f458c57b45e3be4ec9d", "973d69c961174d7796d2042fb6ada20c", "52d6b4a076e845b8b87154542a5de815" }.Find(x => HelpersObnorelPublic.Common.StringsEqual(x, schemeGUID)) == null;

            if (encryptionOK)
            { 
                // Decrypt params...
                foreach (System.Data.DataRow dr in dt.Rows)
                {
                    string params_enc = Conversions.ToString(dr["params_enc"]);
                    // Rows with an empty params_enc keep their plain params. Rows that have one
                    // lose any plain text in params, even if it differs.
                    if (!string.IsNullOrEmpty(params_enc))
                    {
                        dr["params"] = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(params_enc, Conversions.ToString(AutoprovLibs.v2017.Cloud.AES_Encryption_DATABASE_INTERNAL_KEY));
                    }
                }
            }

            return dt;
        }

        /// <summary>
        /// Packs getParams_DT as the table Params at index 0, together with a table Messages
        /// listing the MessageTypes enum. The enum table's first two columns are renamed
        /// messageType and Message after it is added, so the enum table must have at least two
        /// columns.
        /// </summary>
        public static System.Data.DataSet getParams_DS(String schemeGUID, AutoprovConsts.ParamsTypes paramsType, bool deletedParams)
        {
            System.Data.DataSet _ds = new System.Data.DataSet();
            _ds.Tables.Add(getParams_DT(schemeGUID, paramsType, deletedParams));   //Params table is 0 
            _ds.Tables.Add(HelpersObnorelPublic.Converts.EnumToDataTable(typeof(AutoprovConsts.MessageTypes), true));
            _ds.Tables[1].Columns[0].ColumnName = "messageType";
            _ds.Tables[1].Columns[1].ColumnName = "Message";

            _ds.Tables[0].TableName = "Params";
            _ds.Tables[1].TableName = "Messages";
            return _ds;
        }

        /// <summary>
        /// Returns the params text of the active, undeleted row of one type for a scheme, or an
        /// empty string when no row qualifies. When the scheme has more than one row of that type,
        /// rows whose params and params_enc are both empty are deleted first, whatever their active
        /// or Deleted state. Example: rows older ('old=10', inactive), empty ('', inactive) and one
        /// active 'x=1' row. The empty row is deleted, older stays, and x=1 is returned.
        /// </summary>
        public static string getParams(String schemeGUID, AutoprovConsts.ParamsTypes paramsType, bool writeLogs)
        {
            // If multiple then delete those who not contains params
            string result = string.Empty;
            System.Text.StringBuilder _sb = new System.Text.StringBuilder();
            _sb.AppendFormat("SchemeGUID='{0}' AND paramsType={1}", (schemeGUID ?? "").Replace("'", "''"), (int)paramsType);
            // The count uses only the scheme and type. The active and Deleted conditions are
            // appended to the same builder after the cleanup.
            if (HelpersObnorelPublic.SQL2.SELECT_COUNT_FROM_TABLE(tableNameParams, _sb.ToString()) > 1)
            {
                System.Collections.ArrayList _al = new System.Collections.ArrayList();
                int maxlength = 0;
                // first have to find max length for params in that table
                System.Data.DataTable dtParamsOrderedByParamsLen = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableNameParams, _sb.ToString(), "");
                foreach (System.Data.DataRow dr_ in dtParamsOrderedByParamsLen.Rows)
                {
                    // ConditionalCompareObjectGreater against "" is true for a non-empty value, so
                    // a row with either column filled is kept.
                    if (Operators.ConditionalCompareObjectGreater(dr_["params"], "", false) || Operators.ConditionalCompareObjectGreater(dr_["params_enc"], "", false))
                    {
                        maxlength = Math.Max(maxlength, Conversions.ToString(dr_["params"]).Length);
                    }
                    else
                    {
                        _al.Add(dr_["GUID"]);
                    }
                }

                // Delete these params...
                if (_al.Count > 0)
                {
                    // The collected GUIDs are joined with commas, each wrapped in single quotes,
                    // to form the IN list.
                    string cmd = String.Format("DELETE FROM {0} WHERE GUID IN ({1})", tableNameParams, HelpersObnorelPublic.Common.ArrayToString(_al, ",", "'", "'"));
                    HelpersObnorelPublic.SQL2.ExecuteCommand(cmd);
                }
            }

            _sb.Append(" AND active=1");
            _sb.Append(" AND Deleted=0");
            System.Data.DataRow dr = HelpersObnorelPublic.SQL2.SELECT_ROW_FROM_TABLE(tableNameParams, _sb.ToString(), true);
            if (dr != null)
            {
                bool encryptionOK = new System.Collections.Generic.List<string>{"b322dfe869b24ebda9ec81f9d7f716fb", "99fc8b4d1ae04fee884767fd8e309c85", "0fa832d112ac419c948bfb9d17b201b3", "b75d35768dc24336b11471279352f819", "b930c6888f6146d38a02f6527aecc94b", "6e094e211d3249329c60c69ca51283d6", "8cdf328076e648b7a86f9ac2ec9d240b", "d9b7a10cad084396b91e1987447377b9", "afe134ce7aeb422fae7d1befa9b9eb13", "e9a06be042034f458c57b45e3be4ec9d", "973d69c961174d7796d2042fb6ada20c", "52d6b4a076e845b8b87154542a5de815" }.Find(x => HelpersObnorelPublic.Common.StringsEqual(x, schemeGUID)) == null;

                // 141208 - Support for fleksibel crypted params
                bool hasParamsEnc = false;
                String paramsColumn = string.Empty;
                String paramsEncColumn = string.Empty;
                // Column names are matched through StringsEqual to pick up the spelling the table
                // uses for params and params_enc. A table without params_enc skips decryption.
                foreach (System.Data.DataColumn dc in dr.Table.Columns)
                {
                    String columnName = dc.ColumnName;
                    if (HelpersObnorelPublic.Common.StringsEqual(columnName, "params"))
                    {
                        paramsColumn = columnName;
                    }

                    if (HelpersObnorelPublic.Common.StringsEqual(columnName, "params_enc"))
                    {
                        hasParamsEnc = true;
                        paramsEncColumn = columnName;
                    }
                }

                result = Conversions.ToString(dr[paramsColumn]);

                // & evaluates both sides. Decryption needs the column, a scheme outside the list
                // and a non-empty params_enc; otherwise the plain params text stands.
                if (hasParamsEnc & encryptionOK)
                {
                    // Decrypt params...
                    string params_enc = Conversions.ToString(dr[paramsEncColumn]);
                    if (!string.IsNullOrEmpty(params_enc))
                    {
                        result = AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(params_enc, Conversions.ToString(AutoprovLibs.v2017.Cloud.AES_Encryption_DATABASE_INTERNAL_KEY));
                    }
                }
            }

            // Return
            return result;
        }

        /// <summary>
        /// Looks paramName up in three places and stops at the first non-empty value. First comes
        /// the active customer-encrypted params, then the active scheme params, then, only when
        /// getDefaultFromTemplateXML is set, the XmlParams2 defaults. Params text is parsed as an
        /// ampersand-delimited list. An empty value counts as not found, so a parameter set to
        /// empty at customer level falls through to the scheme level. Example: customer a=1 and
        /// scheme a=2&amp;b=3 give 1 for a and 3 for b.
        /// </summary>
        public static string getParamValue(String schemeGUID, String paramName, Boolean getDefaultFromTemplateXML)
        {
            // Try first from customer encrypted params 
            String parms = getParams(schemeGUID, AutoprovConsts.ParamsTypes.CustomerEncryptedParams, false);

            String theParamValue = "";
            if ((string.Compare(parms, "", false) > 0))
            {
                theParamValue = HelpersAutoprov.Params.GetParamValue(parms, paramName, HelpersAutoprov.Params.paramsListDelimiter.Ampersand);
            }

            // If last try not succeeded, try customer default params 
            if (string.Compare(theParamValue, "", false) == 0)
            {
                parms = getParams(schemeGUID, AutoprovConsts.ParamsTypes.SchemeParams, false);
                if ((string.Compare(parms, "", false) > 0))
                {
                    theParamValue = HelpersAutoprov.Params.GetParamValue(parms, paramName, HelpersAutoprov.Params.paramsListDelimiter.Ampersand);
                }
            }

            // If still not found value, try internal xml params encrypted
            if ((string.Compare(theParamValue, "", false) == 0) & (getDefaultFromTemplateXML))
            {
                theParamValue = HelpersAutoprov.XmlParams2.getParamValue(paramName);
            }

            return theParamValue;
        }

        /// <summary>
        /// Reads \System\MaxProxies without template defaults and returns a value from 0 to 9.
        /// </summary>
        public static int getParamValue_MaxProxies(String schemeGUID)
        {
            // Temp define variables
            string strMaxProxies = getParamValue(schemeGUID, "\\System\\MaxProxies", false);
            // A missing or non-numeric value becomes 1; IIf evaluates both branches, but only the
            // chosen one is converted.
            int intMaxProxies = Conversions.ToInteger(Interaction.IIf(Versioned.IsNumeric(strMaxProxies), strMaxProxies, 1));
            intMaxProxies = Math.Max(intMaxProxies, 1);
            intMaxProxies = Math.Min(intMaxProxies, 10);
            // Examples: 25 clamps to 10 and returns 9, 4 returns 3, and a missing value gives 1,
            // which returns 0.
            intMaxProxies = intMaxProxies - 1;

            return intMaxProxies;
        }
    }

    /// <summary>
    /// Stores messages by type and LCID and lists them, adding any pairs from the base
    /// configuration that the table lacks.
    /// </summary>
    public class Messages
    {
        static private string tableName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Messages);

        public Messages()
        {
        }

        /// <summary>
        /// Inserts or updates the Messages row keyed by messageGUID. As in Params.Save, Deleted is
        /// written only when saveDeleted is set.
        /// </summary>
        public static bool Save(String messageGUID, int active, int messageType, String LCID, int messageId, String messageXML, int deleted, bool saveDeleted)
        {
            System.Collections.ArrayList _sf = new System.Collections.ArrayList();
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("GUID", messageGUID));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("active", active));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("messageType", messageType));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("LCID", LCID));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("messageId", messageId));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("messageXML", messageXML));
            if (saveDeleted)
            {
                _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("Deleted", deleted));
            }

            return HelpersObnorelPublic.SQL2.SaveRow(tableName, _sf, "GUID", messageGUID, false);
        }

        ///ATTENTION HelpersObnorelPublic.Data.DESERIALIZE!!!
        private static System.Data.DataTable getAndCheckMessages()
        {
            // Loads undeleted messages ordered by type, then adds each messageType/LCID pair from
            // the base configuration that the table lacks, and reloads if anything was added.
            string whereMessageTable = "Deleted=0";
            System.Data.DataTable dtCurrentMessageTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableName, "*", "MessageType", HelpersObnorelPublic.SQL2.OrderBY.Ascend, whereMessageTable, 0);

            // Check for new messages
            Boolean doRefillTable = false;

            // The path comes from the current request's physical application path, so this only
            // works while HttpContext.Current has a request.
            string filePath = string.Format("{0}App_Data\\base_configuration.bin", System.Web.HttpContext.Current.Request.PhysicalApplicationPath);
            string dummy = "";
            byte[] fileContent = HelpersObnorelPublic.InOut.FileToByteArray(ref dummy, filePath);

            // The file is read as a serialized DataSet. Only a table named like the Messages table
            // is used; without one nothing is added.
            System.Data.DataSet _ds = HelpersObnorelPublic.Data.DeserializeDataset(fileContent, true, "<BASE_CONFIGURATION_KEY>");
            if (_ds.Tables.Contains(tableName))
            {
                System.Data.DataTable dt = _ds.Tables[tableName];
                foreach (System.Data.DataRow dr in dt.Rows)
                {
                    AutoprovConsts.MessageTypes msgType = (AutoprovConsts.MessageTypes)Conversions.ToInteger(dr["messageType"]);
                    string lcid = Conversions.ToString(dr["LCID"]);
                    // A base row counts as new when no current row has the same messageType and
                    // LCID. Deleted rows were left out of the current table, so a pair present
                    // only as deleted is added again.
                    string filterStr = string.Format("messageType={0} AND LCID='{1}'", (int)msgType, lcid);
                    if (dtCurrentMessageTable.Select(filterStr).Length == 0)
                    {
                        // Each added row gets a fresh 32-character GUID and active=1, and takes
                        // messageId, messageXML and Deleted from the base row.
                        Save(HelpersObnorelPublic.Common.NewGUID(32), 1, (int)msgType, lcid, Conversions.ToInteger(dr["messageId"]), Conversions.ToString(dr["messageXML"]), Conversions.ToInteger(dr["Deleted"]), true);
                        doRefillTable = true;
                    }
                }
            }

            if (doRefillTable)
            {
                dtCurrentMessageTable = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableName, "*", "MessageType", HelpersObnorelPublic.SQL2.OrderBY.Ascend, whereMessageTable, 0);
            }

            return dtCurrentMessageTable;
        }

        /// <summary>
        /// Adds a boolActive column as getParams_DT does, and pairs the messages with an enum table
        /// named MessageTypes.
        /// </summary>
        public static System.Data.DataSet getMessages()
        {
            System.Data.DataTable dt = getAndCheckMessages();

            dt.Columns.Add(new System.Data.DataColumn("boolActive", typeof(Boolean)));
            foreach (System.Data.DataRow dr in dt.Rows)
            {
                dr["boolActive"] = Conversions.ToBoolean(dr["active"]);
            }

            System.Data.DataSet _ds = new System.Data.DataSet();
            _ds.Tables.Add(dt);
            _ds.Tables.Add(HelpersObnorelPublic.Converts.EnumToDataTable(typeof(AutoprovConsts.MessageTypes), true));
            _ds.Tables[0].TableName = "Messages";
            _ds.Tables[1].TableName = "MessageTypes";

            return _ds;
        }

        /// <summary>
        /// Builds a two-column list that starts with a placeholder row (-1, empty) and then has one
        /// row per stored message, named by its MessageTypes enum name. Duplicates stay: two
        /// messages of the same type in different LCIDs give two rows. A type that is not an enum
        /// member gets a null name from Enum.GetName.
        /// </summary>
        public static System.Data.DataTable getAvailableMessages()
        {
            System.Data.DataSet ds = getMessages();
            System.Data.DataTable availableMessages = new System.Data.DataTable();

            availableMessages.Columns.Add(new System.Data.DataColumn("messageType", typeof(int)));
            availableMessages.Columns.Add(new System.Data.DataColumn("Message", typeof(string)));

            System.Data.DataRow dr = availableMessages.NewRow();
            dr["messageType"] = -1;
            dr["Message"] = "";
            availableMessages.Rows.Add(dr);

            AutoprovConsts.MessageTypes mt;
            foreach (System.Data.DataRow drm in ds.Tables["Messages"].Rows)
            {
                dr = availableMessages.NewRow();
                dr["messageType"] = drm["messageType"];
                mt = (AutoprovConsts.MessageTypes)Conversions.ToInteger(drm["messageType"]);
                dr["Message"] = Enum.GetName(typeof(AutoprovConsts.MessageTypes), mt);
                availableMessages.Rows.Add(dr);
            }

            return availableMessages;
        }
    }

    public class Forms
    {
        static private string tableName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Forms);

        public Forms()
        {
        }

        /// <summary>
        /// Inserts or updates the Forms row keyed by formGUID. Deleted is not among the saved
        /// fields.
        /// </summary>
        public static bool Save(string formGUID, int isActive, AutoprovConsts.FormType formType, String description, string content, int width, int height, int positioning)
        {
            System.Collections.ArrayList _sf = new System.Collections.ArrayList();
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("GUID", formGUID));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("isActive", isActive));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("formType", (int)formType));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("description", description));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("content", content));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("width", width));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("height", height));
            _sf.Add(new HelpersObnorelPublic.SQL2.FieldValue("positioning", positioning));

            return HelpersObnorelPublic.SQL2.SaveRow(tableName, _sf, "GUID", formGUID, false);
        }

        public static System.Data.DataTable getForms(AutoprovConsts.FormType formType)
        {
            // Get all visible (meaning not deleted) forms with type specified
            string whereClause = string.Format("Deleted=0 AND FormType={0}", (int)formType);
            return HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableName, whereClause, "");
        }
    }

    /// <summary>
    /// Lists request logs with scheme names and account flags in place of the raw GUIDs.
    /// </summary>
    public class Logs
    {
        static private string tableName = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Logs);
        public Logs()
        {
        }

        /// <summary>
        /// Returns the log rows newest first. A non-empty schemeGUID limits the rows to that
        /// scheme. Otherwise a non-superadmin with a scheme list sees only those schemes, while a
        /// superadmin or a null list gets every row. accountGUID takes no part in filtering.
        /// </summary>
        public static System.Data.DataTable getLogs(string schemeGUID, string accountGUID, bool agentIsSuperAdmin, System.Collections.ArrayList agentSchemes)
        {
            // Return data
            string clmns = "schemeGUID, accountGUID, reqLIC, reqLCID, LicenseKey, VersionID, WindowsUser, LocalIP, reqDisplayName, reqUsername, reqAuthUsername, reqPassword, reqIntUsername, reqIntPassword, errorIndex, CreatedDate";

            // Filter
            string whereString = "";

            // For agentIsSuperAdmin or non-admin have access to some schemes...
            if (string.Compare(schemeGUID, "", false) > 0)
            {
                whereString = string.Format("SchemeGUID='{0}'", schemeGUID.Replace("'", "''"));
            }
            else if ((!agentIsSuperAdmin) & (!(agentSchemes == null)))
            {
                // An empty list gives IN (NULL), which matches no row.
                whereString = string.Format("SchemeGUID IN ({0})", agentSchemes.Count > 0 ? HelpersObnorelPublic.Common.ArrayToString(agentSchemes, ",", "'", "'") : "NULL");
            }

            // Collect data with schemeguid etc.
            System.Data.DataTable _dt = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tableName, clmns, "CreatedDate", HelpersObnorelPublic.SQL2.OrderBY.Descend, whereString, 0);

            // Extend with two new columns
            _dt.Columns.Add(new System.Data.DataColumn("Scheme", typeof(string)));
            _dt.Columns.Add(new System.Data.DataColumn("foundAccount", typeof(bool)));

            // Replace with stringnames
            System.Data.DataTable _schemeDt = HelpersObnorelPublic.SQL2.GetDataTable("SELECT GUID, Description FROM " + HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.Schemes));
            foreach (System.Data.DataRow dr in _dt.Rows)
            {
                // Extends with schemename
                if (string.Compare(schemeGUID, "", false) == 0)
                {
                    if (Operators.ConditionalCompareObjectGreater(dr["schemeGUID"], "", false))
                    {
                        System.Data.DataRow[] schemeDrs = _schemeDt.Select("GUID='" + Conversions.ToString(dr["schemeGUID"]) + "'");
                        if (schemeDrs.Length > 0)
                        {
                            dr["Scheme"] = schemeDrs[0]["Description"];
                        }
                        else
                        {
                            dr["Scheme"] = "unknown!";
                        }
                    }
                }

                // True for a non-empty accountGUID.
                dr["foundAccount"] = Operators.CompareObjectGreater(dr["accountGUID"], "", false);
            }

            // Remove unused colums
            _dt.Columns.Remove("schemeGUID");
            // Both GUID columns are dropped only after the loop that reads them.
            _dt.Columns.Remove("accountGUID");

            // Return
            return _dt;
        }
    }

    public partial class pollRequests
    {
        public pollRequests()
        { }
    }
}
