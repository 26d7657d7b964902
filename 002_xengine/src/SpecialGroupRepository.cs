namespace xengine
{
    using MySql.Data.MySqlClient;
    using System;
    using System.Collections.Generic;
    using System.Windows.Forms;

    /// <summary>
    /// Database lookups for sub-acute, chronic, special and dental groups. Every lookup opens its
    /// own connection and closes it in finally; errors are shown in a message box and the default
    /// value is returned.
    /// </summary>
    public class SpecialGroupRepository
    {
        private string connection = new myglobal().getCon();
        public MySqlConnection mMySqlConnection;
        public MySqlCommand mMySqlCommand;
        public MySqlDataAdapter mMySQLAdapter;
        public MySqlDataReader reader;
        public string strSQL = null;

        /// <summary>
        /// Returns "subacute;chronic", each "None" when it does not apply. result must contain a
        /// dash, or Substring with -1 throws.
        /// </summary>
        public string specialgroup(string result, int los, string adl, string adl2, string pd1)
        {
            string str = "";
            string str2 = "None";
            string str3 = "None";
            bool flag = false;
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                this.strSQL = "SELECT * FROM ina_sacgroups where code=@code";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                // The lookup key is result without its last dash-separated part, e.g. "A-4-10-I"
                // looks up "A-4-10".
                this.mMySqlCommand.Parameters.AddWithValue("@code", result.Substring(0, result.LastIndexOf("-")));
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    flag = true;
                    str = this.reader.GetString("lists");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception exception2)
            {
                MessageBox.Show(exception2.Message, "General Error");
            }
            finally
            {
                // If the connection constructor throws, mMySqlConnection still holds the previous
                // instance or null, and Close here can throw.
                this.mMySqlConnection.Close();
            }
            if (flag)
            {
                // A non-empty list that does not hold the principal diagnosis as one of its
                // comma-separated items gives "None;None"; an empty list does not restrict it.
                if ((str.Length > 0) && Array.IndexOf(str.Split(','), pd1) < 0)
                {
                    result = str2 + ";" + str3;
                    return result;
                }
                char[] separator = "-".ToCharArray();
                string[] strArray = result.Split(separator);
                // 0x68 is 104. A stay of 43-103 days gives only a sub-acute code; 104 or more also
                // gives a chronic one. Example: "A-4-10-I" with 50 days and ADL 30 gives
                // "SA-4-10-II;None".
                if ((los > 42) & (los < 0x68))
                {
                    strArray[0] = "S" + strArray[0];
                    strArray[3] = this.ADLscore(adl);
                    str2 = strArray[0] + "-" + strArray[1] + "-" + strArray[2] + "-" + strArray[3];
                }
                else if (los >= 0x68)
                {
                    strArray[0] = "S" + strArray[0];
                    strArray[3] = this.ADLscore(adl);
                    str2 = strArray[0] + "-" + strArray[1] + "-" + strArray[2] + "-" + strArray[3];
                    // Only the "S" prefix added above becomes "C"; the group's own letter stays.
                    strArray[0] = "C" + strArray[0].Substring(1);
                    strArray[3] = this.ADLscore(adl2);
                    str3 = strArray[0] + "-" + strArray[1] + "-" + strArray[2] + "-" + strArray[3];
                }
            }
            result = str2 + ";" + str3;
            return result;
        }

        /// <summary>
        /// Maps a score to I (12-23.x), II (24-35.x), III (36-47.x) or IV (48-60.x); anything else,
        /// including under 12, gives "X". A non-numeric score throws.
        /// </summary>
        public string ADLscore(string adl1)
        {
            double num = double.Parse(adl1);
            if ((num >= 12.0) & (num < 24.0))
            {
                return "I";
            }
            if ((num >= 24.0) & (num < 36.0))
            {
                return "II";
            }
            if ((num >= 36.0) & (num < 48.0))
            {
                return "III";
            }
            if ((num >= 48.0) & (num < 61.0))
            {
                return "IV";
            }
            return "X";
        }

        /// <summary>
        /// Returns "AB-CD-ri" built from the stored code when the row's inacbg contains CBG and its
        /// list matches itemlist; otherwise "None". The code column must be at least four
        /// characters.
        /// </summary>
        public string specialgroup(string SG, string CBG, List<string> itemlist)
        {
            string str = "None";
            string str2 = "";
            string result = "";
            string str4 = "";
            string str5 = "";
            bool flag = false;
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
                    flag = true;
                    str5 = this.reader.GetString("lists");
                    str2 = this.reader.GetString("code");
                    result = this.reader.GetString("inacbg");
                    str4 = this.reader.GetString("ri");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception exception2)
            {
                MessageBox.Show(exception2.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            string[] strArray = null;
            char[] separator = "-".ToCharArray();
            if (flag && result.Contains(CBG))
            {
                // A list starting with a comma (IndexOf 0) is treated as a single item, not split.
                if (str5.IndexOf(",") > 0)
                {
                    separator = ",".ToCharArray();
                    strArray = str5.Split(separator);
                }
                else if (IsIn(str5, itemlist))
                {
                    str = str2;
                    return ((((str2.Substring(0, 2) + "-" + str2.Substring(2, 2)) + "-") + str4));
                }
                if (strArray != null && IsIn(strArray, itemlist))
                {
                    str = str2.Substring(0, 2) + "-" + str2.Substring(2, 2) + "-" + str4;
                }
            }
            return str;
        }

        /// <summary>
        /// The list is either "a,b#c,d", where the first part must match itemlist and the second
        /// itemlist2, or plain "a,b", matched against itemlist2 only. Returns column code2
        /// unformatted.
        /// </summary>
        public string specialgroup(string SG, string CBG, List<string> itemlist, List<string> itemlist2)
        {
            string str = "None";
            string code = "None";
            string str4 = "";
            string str5 = "";
            string str6 = "";
            bool flag = false;
            string[] strArray = null;
            string[] strArray2 = null;
            string[] strArray3 = null;
            try
            {
                this.mMySqlConnection = new MySqlConnection(this.connection);
                this.mMySqlConnection.Open();
                this.strSQL = "SELECT * FROM ina_specialgroups where code=@code " + "AND INACBG LIKE @cbg";
                this.mMySqlCommand = new MySqlCommand(this.strSQL, this.mMySqlConnection);
                this.mMySqlCommand.Parameters.AddWithValue("@code", SG);
                // CBG is wrapped in % for a contains match; any % or _ in CBG acts as a wildcard
                // too.
                this.mMySqlCommand.Parameters.AddWithValue("@cbg", "%" + CBG + "%");
                this.reader = this.mMySqlCommand.ExecuteReader();
                if (this.reader.Read())
                {
                    flag = true;
                    str5 = this.reader.GetString("lists");
                    code = this.reader.GetString("code2");
                    str4 = this.reader.GetString("inacbg");
                    str6 = this.reader.GetString("ri");
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception exception2)
            {
                MessageBox.Show(exception2.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            if (flag)
            {
                // A "#" at position 0 is not treated as a separator, and only the first two "#"
                // parts are used.
                if (str5.IndexOf("#") > 0)
                {
                    char[] separator = "#".ToCharArray();
                    strArray = str5.Split(separator);
                    separator = ",".ToCharArray();
                    strArray2 = strArray[0].Split(separator);
                    separator = ",".ToCharArray();
                    strArray3 = strArray[1].Split(separator);
                    if (IsIn(strArray2, itemlist) && IsIn(strArray3, itemlist2))
                    {
                        str = code;
                    }
                }
                else
                {
                    char[] separator = ",".ToCharArray();
                    strArray = str5.Split(separator);
                    if (IsIn(strArray, itemlist2))
                    {
                        str = code;
                    }
                }
            }
            return str;
        }

        /// <summary>
        /// Formats the stored code as "AB-CD-ri", or "None" when no row exists.
        /// </summary>
        public string specialgroup(string SG)
        {
            string str = "None";
            string str2 = "";
            string str3 = "";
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
                    str2 = this.reader.GetString("code");
                    str3 = this.reader.GetString("ri");
                    str = str2.Substring(0, 2) + "-" + str2.Substring(2, 2) + "-" + str3;
                }
                this.reader.Close();
            }
            catch (MySqlException exception)
            {
                MessageBox.Show(exception.Message, "SQL Error");
            }
            catch (Exception exception2)
            {
                MessageBox.Show(exception2.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            return str;
        }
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

        /// <summary>
        /// Builds a description from the disability suffix and the S/C prefix. "-III" does not end
        /// with "-II", so the order of tests is correct as written.
        /// </summary>
        public string scDesc(string result)
        {
            string str = "None";
            string str2 = "None";
            if (result.EndsWith("-I"))
            {
                str = "Mild Disability";
            }
            else if (result.EndsWith("-II"))
            {
                str = "Moderate Disability";
            }
            else if (result.EndsWith("-III"))
            {
                str = "Severe Disability";
            }
            else if (result.EndsWith("-IV"))
            {
                str = "Extreme Disability";
            }
            if (result.StartsWith("S"))
            {
                str2 = "Sub Acute - ";
            }
            else if (result.StartsWith("C"))
            {
                str2 = "Chronic - ";
            }
            return (str2 + str);
        }

        /// <summary>
        /// Returns [dental, Description2], or ["None","None"] when no row matches. On a database
        /// error the list is returned empty.
        /// </summary>
        public List<string> specialgroupDental(string DG)
        {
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
                    list.Add(this.reader.GetString("dental").ToString());
                    list.Add(this.reader.GetString("Description2").ToString());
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
            catch (Exception exception2)
            {
                MessageBox.Show(exception2.Message, "General Error");
            }
            finally
            {
                this.mMySqlConnection.Close();
            }
            return list;
        }
    }
}
