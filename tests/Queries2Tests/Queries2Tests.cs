/*
 * Runs the Queries2 calls against the database named by the Autoprov connection string and checks
 * the stored rows through Query. Query is a parameterised raw statement that binds @0, @1, ... in
 * order. The tests make fresh GUIDs and filter by them, except the message test, which counts the
 * whole Messages table. The message test needs ASP.NET hosting: SiteRunner is created in a new
 * application domain and hosts a temporary site whose App_Data holds the base configuration, which
 * gives getAndCheckMessages a request and a physical path.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using System.Web;
using AutoprovConsts;
using MySqlConnector;
using Xunit;

/// <summary>Queries2's data calls against the test database.</summary>
public class Queries2Tests
{
    /// <summary>
    /// Also used for INSERT and UPDATE statements; Fill runs them and returns an empty table when
    /// there is no result set.
    /// </summary>
    static DataTable Query(string sql, params object[] values)
    {
        using (var cn = new MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings["Autoprov"].ConnectionString))
        using (var da = new MySqlDataAdapter(sql, cn))
        {
            for (int i = 0; i < values.Length; i++) da.SelectCommand.Parameters.AddWithValue("@" + i, values[i]);
            var dt = new DataTable();
            da.Fill(dt);
            return dt;
        }
    }

    static string NewGUID() => Guid.NewGuid().ToString("N");
    static string Key => AutoprovLibs.v2017.Cloud.AES_Encryption_DATABASE_INTERNAL_KEY;

    [Fact]
    public void ParamsSaveDeactivatesOtherSchemeParamsAndEncryptsCustomerParams()
    {
        string scheme = NewGUID(), first = NewGUID(), second = NewGUID(), customer = NewGUID(), listed = NewGUID();

        Assert.True(Queries2.Params.Save(first, scheme, 1, ParamsTypes.SchemeParams, "en", "a=1", 0, 0, false));
        Assert.True(Queries2.Params.Save(second, scheme, 1, ParamsTypes.SchemeParams, "en", "a=2", 0, 0, false));
        Queries2.Params.Save(customer, scheme, 1, ParamsTypes.CustomerEncryptedParams, "en", "secret=x", 0, 0, false);
        Queries2.Params.Save(listed, "e9d37e0c60321bb004ef9f77c34ea66f", 1, ParamsTypes.CustomerEncryptedParams, "en", "secret=y", 0, 0, false);

        // first was switched off by the second active SchemeParams save of the same scheme. second
        // keeps active=1 because its own save writes active after the deactivation.
        Assert.Equal(new[] { 0, 1 }, new[] { first, second }.Select(g => Convert.ToInt32(Query("SELECT active FROM Params WHERE GUID=@0", g).Rows[0][0])));
        string encrypted = (string)Query("SELECT params_enc FROM Params WHERE GUID=@0", customer).Rows[0][0];
        Assert.Equal("secret=x", AutoprovLibs.v2017.Cloud.AESCrypto.Decryption.String2String(encrypted, Key));
        Assert.Equal("", Query("SELECT params FROM Params WHERE GUID=@0", customer).Rows[0][0]);
        // A scheme from Params.Save's fixed list stores customer params as plain text and leaves
        // params_enc empty.
        Assert.Equal("", Query("SELECT params_enc FROM Params WHERE GUID=@0", listed).Rows[0][0]);

        // Overwriting the plain column shows that reads return the decrypted params_enc, not
        // params.
        Query("UPDATE Params SET params='changed' WHERE GUID=@0", customer);
        DataSet ds = Queries2.Params.getParams_DS(scheme, ParamsTypes.CustomerEncryptedParams, false);
        Assert.Equal("secret=x", ds.Tables["Params"].Rows[0]["params"]);
        Assert.Equal(true, ds.Tables["Params"].Rows[0]["boolActive"]);
        Assert.Equal(new[] { "messageType", "Message" }, ds.Tables["Messages"].Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        Assert.Equal(Enum.GetNames(typeof(MessageTypes)), ds.Tables["Messages"].Rows.Cast<DataRow>().Select(r => (string)r["Message"]));
    }

    [Fact]
    public void GetParamsCleansEmptyDuplicatesAndReturnsTheActiveRow()
    {
        // The leading characters 0, 1 and 2 fix the order that ORDER BY GUID gives in the
        // assertion below.
        string scheme = NewGUID(), older = "0" + NewGUID().Substring(1), active = "1" + NewGUID().Substring(1), empty = "2" + NewGUID().Substring(1);
        // Two inactive rows of type 0, the value the test compares SchemeParams rows against, one
        // with params and one without.
        Query("INSERT INTO Params (GUID, SchemeGUID, active, paramsType, params) VALUES (@0, @1, 0, 0, 'old=10'), (@2, @1, 0, 0, '')", older, scheme, empty);
        Queries2.Params.Save(active, scheme, 1, ParamsTypes.SchemeParams, "en", "x=1", 0, 0, false);
        Queries2.Params.Save(NewGUID(), scheme, 0, ParamsTypes.CustomerEncryptedParams, "en", "s=1", 0, 0, false);
        Queries2.Params.Save(NewGUID(), scheme, 1, ParamsTypes.CustomerEncryptedParams, "en", "s=2", 0, 0, false);

        // With three SchemeParams rows this call deletes the empty one, keeps older, and returns
        // the active x=1.
        Assert.Equal("x=1", Queries2.Params.getParams(scheme, ParamsTypes.SchemeParams, false));
        Assert.Equal(new[] { older, active }, Query("SELECT GUID FROM Params WHERE SchemeGUID=@0 AND paramsType=0 ORDER BY GUID", scheme).Rows.Cast<DataRow>().Select(r => r[0]));
        // Of the two customer rows only the active one counts, and its params_enc is decrypted
        // back to s=2.
        Assert.Equal("s=2", Queries2.Params.getParams(scheme, ParamsTypes.CustomerEncryptedParams, false));

        // Re-saving with saveDeleted marks the active row deleted, so no row qualifies and the
        // result is empty.
        Queries2.Params.Save(active, scheme, 1, ParamsTypes.SchemeParams, "en", "x=1", 0, 1, true);
        Assert.Equal("", Queries2.Params.getParams(scheme, ParamsTypes.SchemeParams, false));
    }

    [Fact]
    public void GetParamValueTriesCustomerThenSchemeThenDefaultParams()
    {
        string scheme = NewGUID(), bare = NewGUID(), four = NewGUID();
        Queries2.Params.Save(NewGUID(), scheme, 1, ParamsTypes.CustomerEncryptedParams, "en", "a=1&\\System\\MaxProxies=25", 0, 0, false);
        Queries2.Params.Save(NewGUID(), scheme, 1, ParamsTypes.SchemeParams, "en", "a=2&b=3", 0, 0, false);
        Queries2.Params.Save(NewGUID(), four, 1, ParamsTypes.SchemeParams, "en", "\\System\\MaxProxies=4", 0, 0, false);

        Assert.Equal("1", Queries2.Params.getParamValue(scheme, "a", false));
        Assert.Equal("3", Queries2.Params.getParamValue(scheme, "b", false));
        // bare has no rows, so without template defaults nothing is found; with them the test
        // expects 3.
        Assert.Equal("", Queries2.Params.getParamValue(bare, "\\System\\MaxProxies", false));
        Assert.Equal("3", Queries2.Params.getParamValue(bare, "\\System\\MaxProxies", true));
        // scheme's customer value 25 wins over the scheme level and gives 9; four's 4 gives 3;
        // bare has no value and gives 0.
        Assert.Equal(new[] { 9, 3, 0 }, new[] { scheme, four, bare }.Select(Queries2.Params.getParamValue_MaxProxies));
    }

    /// <summary>
    /// Runs the message calls in a site whose root is the given folder, hosted from a throwaway
    /// domain, as hosting a site turns the hosting domain's configuration into a site's.
    /// </summary>
    public class SiteRunner : MarshalByRefObject
    {
        public string[] AvailableMessagesOfSite(string dir)
        {
            // CreateApplicationHost returns a SiteRunner living in the new site's domain, so the
            // AvailableMessages call runs inside that site.
            return ((SiteRunner)System.Web.Hosting.ApplicationHost.CreateApplicationHost(typeof(SiteRunner), "/", dir)).AvailableMessages();
        }

        public string[] AvailableMessages()
        {
            // Gives HttpContext.Current a request, which getAndCheckMessages needs for the
            // physical application path.
            HttpContext.Current = new HttpContext(new System.Web.Hosting.SimpleWorkerRequest("page", "", TextWriter.Null));
            return Queries2.Messages.getAvailableMessages().Rows.Cast<DataRow>().Select(r => r["messageType"] + ":" + r["Message"]).ToArray();
        }
    }

    [Fact]
    public void MessagesAreFilledFromBaseConfigurationAndListedByTypeName()
    {
        string dir = Path.Combine(Path.GetTempPath(), NewGUID());
        Directory.CreateDirectory(Path.Combine(dir, "App_Data"));
        Directory.CreateDirectory(Path.Combine(dir, "bin"));
        // The site's bin receives every file of the test's folder so that the hosted site can load
        // the same assemblies.
        foreach (string file in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)) File.Copy(file, Path.Combine(dir, "bin", Path.GetFileName(file)));
        // The test's own configuration becomes the site's web.config, carrying the Autoprov
        // connection string over.
        File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(dir, "web.config"));
        var baseConfiguration = new DataTable("Messages");
        foreach (var column in new[] { "messageType", "LCID", "messageId", "messageXML", "Deleted" }) baseConfiguration.Columns.Add(column);
        baseConfiguration.Rows.Add((int)MessageTypes.Warning, "en", 7, "<m/>", 0);
        // Warning/en already exists after the Save below, so only Error/de should be added from
        // this file.
        baseConfiguration.Rows.Add((int)MessageTypes.Error, "de", 8, "<m/>", 0);
        var ds = new DataSet();
        ds.Tables.Add(baseConfiguration);
        ds.WriteXml(Path.Combine(dir, "App_Data", "base_configuration.bin"), XmlWriteMode.WriteSchema);
        Queries2.Messages.Save(NewGUID(), 1, (int)MessageTypes.Warning, "en", 1, "<m/>", 0, false);

        // The new domain reuses the current setup, so SiteRunner's assembly loads there.
        AppDomain host = AppDomain.CreateDomain("host", null, AppDomain.CurrentDomain.SetupInformation);
        var runner = (SiteRunner)host.CreateInstanceAndUnwrap(typeof(SiteRunner).Assembly.FullName, typeof(SiteRunner).FullName);

        // The placeholder row comes first, then one row per stored message in type order.
        Assert.Equal(new[] { "-1:", "1:Warning", "2:Error" }, runner.AvailableMessagesOfSite(dir));
        // Counts every Messages row, so the table must start this test empty.
        Assert.Equal(2, Query("SELECT GUID FROM Messages").Rows.Count);
    }

    [Fact]
    public void FormsOfATypeAreItsVisibleOnes()
    {
        string shown = NewGUID(), deleted = NewGUID();
        Queries2.Forms.Save(shown, 1, FormType.Survey, "shown", "<p/>", 10, 20, 0);
        Queries2.Forms.Save(deleted, 1, FormType.Survey, "deleted", "<p/>", 10, 20, 0);
        Queries2.Forms.Save(NewGUID(), 1, FormType.Login, "login", "<p/>", 10, 20, 0);
        // The form is deleted through SQL after its save; the Login form is excluded by type,
        // leaving only shown.
        Query("UPDATE Forms SET Deleted=1 WHERE GUID=@0", deleted);

        var forms = Queries2.Forms.getForms(FormType.Survey).Rows.Cast<DataRow>().Select(r => (string)r["GUID"]).ToList();
        Assert.Contains(shown, forms);
        Assert.Single(forms);
    }

    [Fact]
    public void LogsAreNewestFirstFilteredBySchemeOrTheAgentsSchemes()
    {
        string a = NewGUID(), b = NewGUID(), c = NewGUID();
        Query("INSERT INTO Schemes VALUES (@0, 'Scheme A')", a);
        // The dates set the newest-first order; only the old row carries an account.
        Query("INSERT INTO Logs (schemeGUID, accountGUID, reqLIC, CreatedDate) VALUES (@0, 'acc', 'old', '2024-01-01'), (@0, '', 'new', '2024-02-01'), (@1, '', 'b', '2024-03-01'), (@2, '', 'c', '2024-04-01')", a, b, c);

        DataTable ofScheme = Queries2.Logs.getLogs(a, "", false, null);
        // Non-admin with schemes a and b: c is left out, and b, which has no Schemes row, shows as
        // unknown!.
        DataTable ofAgent = Queries2.Logs.getLogs("", "", false, new ArrayList { a, b });

        Assert.Equal(new[] { "new:False", "old:True" }, ofScheme.Rows.Cast<DataRow>().Select(r => r["reqLIC"] + ":" + r["foundAccount"]));
        Assert.False(ofScheme.Columns.Contains("schemeGUID") || ofScheme.Columns.Contains("accountGUID"));
        Assert.Equal(new[] { "b:unknown!", "new:Scheme A", "old:Scheme A" }, ofAgent.Rows.Cast<DataRow>().Select(r => r["reqLIC"] + ":" + r["Scheme"]));
        // A superadmin ignores the scheme list and also sees c.
        Assert.Contains(Queries2.Logs.getLogs("", "", true, new ArrayList { a }).Rows.Cast<DataRow>(), r => (string)r["reqLIC"] == "c");
    }

    [Fact]
    public void LastPollMessageIsTheNewestOfItsLevel()
    {
        string scheme = NewGUID(), group = NewGUID(), older = NewGUID(), newer = NewGUID();
        Query("INSERT INTO EnumeratedMessages (GUID, Message) VALUES (@0, 'older'), (@1, 'newer')", older, newer);
        // Rows are dated January and February at scheme level, plus a March row that carries a
        // group.
        Query("INSERT INTO PollMessages (SchemeGUID, GroupGUID, AccountGUID, MessageEditorGUID, CreatedDate) VALUES (@0, '', '', @2, '2024-01-01'), (@0, '', '', @3, '2024-02-01'), (@0, @1, '', @2, '2024-03-01')", scheme, group, older, newer);

        // The March row has a group, so the Scheme level skips it and the February row, newer,
        // wins.
        Assert.Equal("newer", Queries2.PollMessages.GetLastMessage(Intern.MessageLevel.Scheme, scheme, "", "")["Message"]);
        Assert.Equal("older", Queries2.PollMessages.GetLastMessage(Intern.MessageLevel.Group, scheme, group, "")["Message"]);
        // No poll row has this account, so no message row is returned.
        Assert.Null(Queries2.PollMessages.GetLastMessage(Intern.MessageLevel.User, scheme, group, NewGUID()));
    }
}
