/*
 * Looks up special group rows in MySQL tables and turns them into group codes and readable
 * descriptions. Each lookup method opens its own connection, runs one parameterised query through
 * the shared public fields, reads at most one row and closes the connection in finally. Errors
 * raised inside the try are shown in a message box, and the method then goes on with its default
 * values, mostly "None". The length-of-stay overload of specialgroup combines a table lookup with
 * ADLscore to build sub-acute and chronic codes, and scDesc turns such a code back into text.
 */
namespace xengine
{
    using MySql.Data.MySqlClient;
    using System;
    using System.Collections.Generic;
    using System.Windows.Forms;

    public class SpecialGroupRepository
    {
        private string connection = new myglobal().getCon();
        /// <summary>
        /// These fields are replaced on every call, so they hold only the objects of the most
        /// recent lookup; strSQL keeps the last query text.
        /// </summary>
        public MySqlConnection mMySqlConnection;
        public MySqlCommand mMySqlCommand;
        public MySqlDataAdapter mMySQLAdapter;
        public MySqlDataReader reader;
        public string strSQL = null;

        public string specialgroup(string result, int los, string adl, string adl2, string pd1)
        {
            string lists = "";
            string subacute = "None";
            string chronic = "None";
            bool found = false;
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                this.strSQL = "SELECT * FROM ina_sacgroups where code=@code";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                // This drops the last dash-separated part, so "A-4-10-I" is looked up as "A-4-10".
                // With no dash, LastIndexOf gives -1 and Substring throws. That error is caught as
                // a general error, so the method returns "None;None".
                this.mMySqlCommand.Parameters.AddWithValue("@code", result.Substring(0, result.LastIndexOf("-")));
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    found = true;
                    lists = this.reader.GetString("lists");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            // A row that is found but has a stay of 42 days or less still gives "None;None",
            // because neither los branch runs.
            if (found)
            {
                // A non-empty list that does not hold the principal diagnosis as one of its
                // comma-separated items gives "None;None"; an empty list does not restrict it.
                if ((lists.Length > 0) && Array.IndexOf(lists.Split(','), pd1) < 0)
                {
                    result = subacute + ";" + chronic;
                    return result;
                }
                // This runs outside the try, so the result must have at least four dash-separated
                // parts here, or the index error reaches the caller.
                string[] parts = result.Split('-');
                // A stay of 43-103 days gives only a sub-acute code; 104 or more also gives a
                // chronic one. Example: "A-4-10-I" with 50 days and ADL 30 gives "SA-4-10-II;None".
                if ((los > 42) & (los < 104))
                {
                    parts[0] = "S" + parts[0];
                    parts[3] = this.ADLscore(adl);
                    subacute = parts[0] + "-" + parts[1] + "-" + parts[2] + "-" + parts[3];
                }
                else if (los >= 104)
                {
                    // Example: "A-4-10-I" with 120 days, adl "20" and adl2 "50" gives
                    // "SA-4-10-I;CA-4-10-IV".
                    parts[0] = "S" + parts[0];
                    parts[3] = this.ADLscore(adl);
                    subacute = parts[0] + "-" + parts[1] + "-" + parts[2] + "-" + parts[3];
                    // Only the "S" prefix added above becomes "C"; the group's own letter stays.
                    parts[0] = "C" + parts[0].Substring(1);
                    parts[3] = this.ADLscore(adl2);
                    chronic = parts[0] + "-" + parts[1] + "-" + parts[2] + "-" + parts[3];
                }
            }
            result = subacute + ";" + chronic;
            return result;
        }

        public string ADLscore(string adl1)
        {
            // double.Parse uses the current culture and throws on non-numeric text. It is called
            // outside any try, so that error reaches the caller. The bands are half-open: 47.5
            // gives "III", 60.5 gives "IV", and anything below 12, or 61 and above, gives "X".
            double score = double.Parse(adl1);
            if ((score >= 12.0) & (score < 24.0))
            {
                return "I";
            }
            if ((score >= 24.0) & (score < 36.0))
            {
                return "II";
            }
            if ((score >= 36.0) & (score < 48.0))
            {
                return "III";
            }
            if ((score >= 48.0) & (score < 61.0))
            {
                return "IV";
            }
            return "X";
        }

        /// <summary>
        /// A match needs a row for SG whose inacbg column contains CBG as a substring, and a lists
        /// entry that equals one of the items.
        /// </summary>
        public string specialgroup(string SG, string CBG, List<string> itemlist)
        {
            string group = "None";
            string code = "";
            string inacbg = "";
            string ri = "";
            string lists = "";
            bool found = false;
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                this.strSQL = "SELECT * FROM ina_specialgroups where code=@code";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                this.mMySqlCommand.Parameters.AddWithValue("@code", SG);
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    found = true;
                    lists = this.reader.GetString("lists");
                    code = this.reader.GetString("code");
                    inacbg = this.reader.GetString("inacbg");
                    ri = this.reader.GetString("ri");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            string[] items = null;
            if (found && inacbg.Contains(CBG))
            {
                // Only a comma after the first character splits lists. Otherwise the whole lists
                // text must equal an item exactly, because this class's IsIn uses equality, not a
                // prefix test.
                if (lists.IndexOf(",") > 0)
                {
                    items = lists.Split(',');
                }
                else if (IsIn(lists, itemlist))
                {
                    // Takes the first two characters of code, then the next two, then ri; "AB12"
                    // with ri "II" gives "AB-12-II". This runs outside the try, so code must have
                    // at least four characters.
                    return code.Substring(0, 2) + "-" + code.Substring(2, 2) + "-" + ri;
                }
                if (items != null && IsIn(items, itemlist))
                {
                    group = code.Substring(0, 2) + "-" + code.Substring(2, 2) + "-" + ri;
                }
            }
            return group;
        }

        public string specialgroup(string SG, string CBG, List<string> itemlist, List<string> itemlist2)
        {
            string group = "None";
            string code = "None";
            string inacbg = "";
            string lists = "";
            string ri = "";
            bool found = false;
            string[] parts = null;
            string[] firstItems = null;
            string[] secondItems = null;
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                // CBG is matched as a substring by LIKE with "%" on both sides, so any "%" or "_"
                // inside CBG also acts as a wildcard. The value returned is the code2 column as
                // stored, not reformatted.
                this.strSQL = "SELECT * FROM ina_specialgroups where code=@code " + "AND INACBG LIKE @cbg";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                this.mMySqlCommand.Parameters.AddWithValue("@code", SG);
                this.mMySqlCommand.Parameters.AddWithValue("@cbg", "%" + CBG + "%");
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    found = true;
                    lists = this.reader.GetString("lists");
                    code = this.reader.GetString("code2");
                    inacbg = this.reader.GetString("inacbg");
                    ri = this.reader.GetString("ri");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            if (found)
            {
                if (lists.IndexOf("#") > 0)
                {
                    // With "#" after the first character, both halves must match. Example: lists
                    // "A,B#C" with itemlist ["B"] and itemlist2 ["C"] returns code2. Text after a
                    // second "#" is not read.
                    parts = lists.Split('#');
                    firstItems = parts[0].Split(',');
                    secondItems = parts[1].Split(',');
                    if (IsIn(firstItems, itemlist) && IsIn(secondItems, itemlist2))
                    {
                        group = code;
                    }
                }
                else
                {
                    // Without such a "#", only itemlist2 is checked and itemlist has no effect.
                    parts = lists.Split(',');
                    if (IsIn(parts, itemlist2))
                    {
                        group = code;
                    }
                }
            }
            return group;
        }

        public string specialgroup(string SG)
        {
            string group = "None";
            string code = "";
            string ri = "";
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                this.strSQL = "SELECT * FROM ina_specialgroups where code=@code";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                this.mMySqlCommand.Parameters.AddWithValue("@code", SG);
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    code = this.reader.GetString("code");
                    ri = this.reader.GetString("ri");
                    // Any row found is formatted, with no list check. Here the Substring calls sit
                    // inside the try, so a code shorter than four characters is caught and the
                    // method returns "None".
                    group = code.Substring(0, 2) + "-" + code.Substring(2, 2) + "-" + ri;
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            return group;
        }
        /// <summary>
        /// Exact equality, unlike the prefix test of the same name in InaCbgResultProcessor.
        /// </summary>
        private static bool IsIn(string s, List<string> itemlist)
        {
            for (int i = 0; i < itemlist.Count; i++)
            {
                if (s.Equals(itemlist[i]))
                {
                    return true;
                }
            }
            return false;
        }

        private static bool IsIn(string[] s, List<string> itemlist)
        {
            for (int i = 0; i < itemlist.Count; i++)
            {
                for (int j = 0; j < s.Length; j++)
                {
                    if (s[j].Equals(itemlist[i]))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        public string scDesc(string result)
        {
            // Each suffix test includes its dash, so "-II" never matches "-I". An "X" suffix or an
            // unknown suffix leaves "None". Only the first letter sets the prefix, and the two
            // defaults are joined with no separator. Example: "SA-4-10-II" gives "Sub Acute -
            // Moderate Disability".
            string disability = "None";
            string prefix = "None";
            if (result.EndsWith("-I"))
            {
                disability = "Mild Disability";
            }
            else if (result.EndsWith("-II"))
            {
                disability = "Moderate Disability";
            }
            else if (result.EndsWith("-III"))
            {
                disability = "Severe Disability";
            }
            else if (result.EndsWith("-IV"))
            {
                disability = "Extreme Disability";
            }
            if (result.StartsWith("S"))
            {
                prefix = "Sub Acute - ";
            }
            else if (result.StartsWith("C"))
            {
                prefix = "Chronic - ";
            }
            return (prefix + disability);
        }

        public List<string> specialgroupDental(string DG)
        {
            // Returns the dental and Description2 values of the first row for DG, or two "None"
            // items. If an error occurs before anything is added, the returned list is empty.
            List<string> list = new List<string>();
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                this.strSQL = "SELECT * FROM dental_specialgroups where CBG=@cbg";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                this.mMySqlCommand.Parameters.AddWithValue("@cbg", DG);
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    list.Add(this.reader.GetString("dental"));
                    list.Add(this.reader.GetString("Description2"));
                }
                else
                {
                    list.Add("None");
                    list.Add("None");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            return list;
        }
    }
}
