using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using MySql.Data.MySqlClient;

// Run in parallel under Mono, these tests have now and then failed on their first MySql.Data call
// ("Method has zero rva"), so this assembly runs them one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace xengine.Tests
{
    static class Db
    {
        // Puts one row into a table, first deleting the rows whose first named column holds the same value.
        public static void Put(string table, params object[] namesAndValues)
        {
            using (var con = new MySqlConnection(new myglobal().getCon()))
            {
                con.Open();
                var cmd = con.CreateCommand();
                var names = new List<string>();
                var marks = new List<string>();
                for (int i = 0; i < namesAndValues.Length; i += 2)
                {
                    names.Add((string)namesAndValues[i]);
                    marks.Add("@p" + i);
                    cmd.Parameters.AddWithValue("@p" + i, namesAndValues[i + 1]);
                }
                cmd.CommandText = "DELETE FROM " + table + " WHERE " + names[0] + " = @p0; INSERT INTO " + table
                    + " (" + string.Join(",", names) + ") VALUES (" + string.Join(",", marks) + ")";
                cmd.ExecuteNonQuery();
            }
        }

        // Runs the action with XENGINE_DB set to the given connection string, closing each message box it opens.
        public static void WithConnection(string connection, Action action)
        {
            string setting = Environment.GetEnvironmentVariable("XENGINE_DB");
            var timer = new Timer { Interval = 100 };
            timer.Tick += (sender, e) => { foreach (Form box in Application.OpenForms.Cast<Form>().ToList()) box.Close(); };
            Environment.SetEnvironmentVariable("XENGINE_DB", connection);
            timer.Start();
            try { action(); }
            finally
            {
                timer.Dispose();
                Environment.SetEnvironmentVariable("XENGINE_DB", setting);
            }
        }

        // A connection string for a database that cannot be reached.
        public const string Unreachable = "server=localhost;port=1;SslMode=None";
    }
}
