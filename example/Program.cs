/*
 * Runs one pass over the Queries2 data calls against the database named by the Autoprov connection
 * string. It saves scheme and customer params under a fresh scheme GUID and reads values back
 * through the customer-then-scheme lookup, then saves a survey form and counts the survey forms,
 * then saves a message. Queries2 has no save call for a log or a poll message, so Insert writes
 * those rows directly before the matching read. Every run makes new GUIDs, so repeated runs add
 * rows rather than overwrite earlier ones.
 */
using System;
using System.Data;
using System.Linq;
using AutoprovConsts;
using MySqlConnector;

/// <summary>Saves and reads back params, a form, a log and a poll message of one example scheme.</summary>
static class Program
{
    static void Main()
    {
        string scheme = Guid.NewGuid().ToString("N"), id = Guid.NewGuid().ToString("N");

        // Saving active SchemeParams first switches off any other SchemeParams row of this scheme.
        // If the stored MaxProxies reads back as 5, getParamValue_MaxProxies prints 4, because it
        // clamps the value to 1..10 and then subtracts one.
        Queries2.Params.Save(Guid.NewGuid().ToString("N"), scheme, 1, ParamsTypes.SchemeParams, "en", "\\System\\MaxProxies=5&Colour=blue", 0, 0, false);
        Queries2.Params.Save(Guid.NewGuid().ToString("N"), scheme, 1, ParamsTypes.CustomerEncryptedParams, "en", "Colour=green", 0, 0, false);
        // Colour is in both param sets, and the customer set is tried first, so blue from the
        // scheme set only shows if the customer lookup comes back empty.
        Console.WriteLine("Colour: " + Queries2.Params.getParamValue(scheme, "Colour", true));
        Console.WriteLine("MaxProxies: " + Queries2.Params.getParamValue_MaxProxies(scheme));

        Queries2.Forms.Save(id, 1, FormType.Survey, "Example survey", "<p>How are we doing?</p>", 400, 300, 0);
        Console.WriteLine("Survey forms: " + Queries2.Forms.getForms(FormType.Survey).Rows.Count);

        // The same id serves as the form GUID and as this message's GUID; they live in different
        // tables.
        Queries2.Messages.Save(id, 1, (int)MessageTypes.Warning, "en", 1, "<message>Example</message>", 0, false);

        Insert("INSERT INTO Logs (schemeGUID, reqLIC, CreatedDate) VALUES (@0, 'EXAMPLE-LIC', NOW())", scheme);
        foreach (DataRow row in Queries2.Logs.getLogs(scheme, "", false, null).Rows)
            Console.WriteLine("Log: " + row["reqLIC"] + " " + row["CreatedDate"]);

        // The EnumeratedMessages GUID must equal the PollMessages MessageEditorGUID, because
        // GetLastMessage finds the message row through that key.
        Insert("INSERT INTO EnumeratedMessages (GUID, Message) VALUES (@0, 'Please update')", id);
        Insert("INSERT INTO PollMessages (SchemeGUID, MessageEditorGUID, CreatedDate) VALUES (@0, @1, NOW())", scheme, id);
        Console.WriteLine("Last message: " + Queries2.PollMessages.GetLastMessage(Intern.MessageLevel.Scheme, scheme, "", "")["Message"]);
    }

    /// <summary>What the other admin pages would have written: a log and a poll message.</summary>
    static void Insert(string sql, params object[] values)
    {
        // Each call opens its own connection. The values are bound to @0, @1, ... in argument
        // order, so the placeholders in sql must be numbered the same way.
        using (var cn = new MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings["Autoprov"].ConnectionString))
        using (var cmd = new MySqlCommand(sql, cn))
        {
            for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@" + i, values[i]);
            cn.Open();
            cmd.ExecuteNonQuery();
        }
    }
}
