/*
 * Checks patient record fields, computes tariffs from database tables, maps procedure codes, and
 * reads and writes tables as CSV. Each database method opens its own MySQL connection from the
 * string taken from the static Globals object, runs a parameterized query, and closes the
 * connection in a finally block. The connection, command and reader fields are replaced on each of
 * these calls, so one instance must not run two of them at once. validatedata2 keeps the diagnosis
 * and procedure lists it accepted, so getDiags and getProcs can return them afterward. Database
 * errors are shown in message boxes; the base tariff lookups rethrow them, while the other lookups
 * go on with a fallback value.
 */
using System;

namespace xengine
{
    public class DataGateway
    {
        /// <summary>
        /// These connection, command and reader fields are shared by every database method below.
        /// Each call overwrites them with new objects, so they only ever hold the objects of the
        /// latest query.
        /// </summary>
        public MySql.Data.MySqlClient.MySqlConnection mMySqlConnection;
        public MySql.Data.MySqlClient.MySqlCommand mMySqlCommand;
        public MySql.Data.MySqlClient.MySqlDataAdapter mMySQLAdapter;
        public MySql.Data.MySqlClient.MySqlDataReader reader;
        public string strSQL = null;	//main SQL variable
        /// <summary>
        /// Connection string read from the static Globals object when the instance is built; the
        /// static field is initialized before any instance field initializer runs, so it is ready
        /// here.
        /// </summary>
        private string connection = Globals.getCon();	//reference to mysqlconnection
        /// <summary>
        /// Set by validatedata2 once it knows the diagnosis list is non-empty, and returned by
        /// getDiags; it stays null until then. procs1 and getProcs work the same way.
        /// </summary>
        public System.Collections.Generic.List<string> diags1;
        public System.Collections.Generic.List<string> procs1;

        public System.Collections.Generic.List<string> getDiags()
        {
            return diags1;
        }
        public System.Collections.Generic.List<string> getProcs()
        {
            return procs1;
        }
        /// <summary>
        /// One object shared by every DataGateway; it supplies the connection string and the
        /// diagnosis table name.
        /// </summary>
        public static myglobal Globals = new myglobal();
        /// <summary>
        /// Checks the fields in a fixed order and returns the code of the first rule that fails, or
        /// "valid" when all pass and the first diagnosis exists in the diagnosis table. No string
        /// argument may be null, since Trim and StartsWith are called on them. The numeric fields
        /// must parse, or Convert throws out of the method.
        /// </summary>
        public string validatedata2(string ptd, string ad, string dd, string los, string bd, string aaiy, string aaid, string bw, string sex, string dds, string pd1, System.Collections.Generic.List<string> diags, System.Collections.Generic.List<string> procs)
        {
            // aaiy must be a whole number and aaid a number. The result is used further down,
            // after the blank check on the same fields.
            int nAAI = 0; decimal nAAID = 0; bool lAAID = Int32.TryParse(aaiy, out nAAI) & decimal.TryParse(aaid, out nAAID); //check if numeric 2013-1023  
            // An empty diagnosis list is rejected before any other field is read and before diags1
            // and procs1 are set, so getDiags and getProcs still return the lists from an earlier
            // call.
            if (diags.Count == 0) { return "X-0-11-X"; }
            diags1 = diags;
            procs1 = procs;
            if (string.IsNullOrEmpty(ptd.Trim()) | ptd.Trim().Equals(""))
                { return "X-0-01-X"; }  // Check Patient type if blank
            else if (ptd.Length < 0)                { return "X-0-01-X"; }  // Check Patient type if blank
            else if (Convert.ToDouble(ptd.Trim()) > 2 | Convert.ToDouble(ptd.Trim()) < 1)                { return "X-0-01-X"; } // check if patient type=1/2    
            else if (string.IsNullOrEmpty(ad.Trim()))                { return "X-0-02-X"; }
            else if (string.IsNullOrEmpty(dd.Trim()))                { return "X-0-03-X"; } // Check Discharge Date if blank 
            else if (string.IsNullOrEmpty(los.Trim()))                { return "X-0-04-X"; } // Check LOS/DOS if blank
            else if (Convert.ToDouble(los.Trim()) < 1 | Convert.ToDouble(los.Trim()) > 1 & ptd.Trim().Equals("2"))     { return "X-0-04-X"; } // Check if LOS is 1 when op   
            else if (string.IsNullOrEmpty(bd.Trim()))                { return "X-0-05-X"; } // Check Birthday if blank 
            else if (string.IsNullOrEmpty(aaiy.Trim()) | string.IsNullOrEmpty(aaid.Trim()))                { return "X-0-06-X"; } // Check Age when comparing to new-born if blank 
            else if (lAAID == false)                {  return "X-0-06-X";} // Age when comparing to new-born if string 
            else if (Convert.ToDecimal(aaiy.Trim()).Equals(0m) && Convert.ToDecimal(aaid.Trim()).Equals(0m))                { return "X-0-06-X"; } // Age when comparing to new-born if 0 
            else if (aaiy.StartsWith("-") | aaid.StartsWith("-"))                { return "X-0-06-X"; } // if AAID/AAIDd has -      
            else
            { // continue
                // For an age in days above 0 and below 8, e.g. aaid "3", only the birth weight is
                // checked here. Sex, discharge status and principal diagnosis are checked only in
                // the other branch, e.g. aaid "0" with aaiy "5".
                if (Convert.ToDouble(aaid.Trim()) > 0 & Convert.ToDouble(aaid.Trim()) < 8)
                { //2014-01-027_V3.0
                    if (string.IsNullOrEmpty(bw.Trim()) | bw.Trim().Equals("0")) { return "X-0-07-X"; } // Check BW if 1st 7 days 
                }
                else
                {
                    if (string.IsNullOrEmpty(sex.Trim())) { return "X-0-08-X"; }
                    if (Convert.ToDouble(sex.Trim()) > 2 | Convert.ToDouble(sex.Trim()) < 1) { return "X-0-08-X"; }
                    if (string.IsNullOrEmpty(dds.Trim())) { return "X-0-09-X"; }
                    if (Convert.ToDouble(dds.Trim()) < 1 | Convert.ToDouble(dds.Trim()) > 5) { return "X-0-09-X"; }
                    if (string.IsNullOrEmpty(pd1.Trim())) { return "X-0-10-X"; } // Check if there is principal diagnostic
                }

                try
                {
                    // A new connection is opened for this single lookup. The finally block closes
                    // it on every exit, including the early return below.
                    mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                    mMySqlConnection.Open();
                    strSQL = "Select * from " + DataGateway.Globals.myDiag() + "  WHERE code = @code";
                    mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                    // Only the first diagnosis in the list is looked up, trimmed and with its dots
                    // removed, so " A01.0" is searched as "A010".
                    mMySqlCommand.Parameters.AddWithValue("@code", diags1[0].Trim().Replace(".", ""));
                    reader = mMySqlCommand.ExecuteReader();
                    if (!reader.Read())
                    {
                        return "X-0-11-X"; // principal diagnosis not found
                    }
                    reader.Close();
                }
                catch (MySql.Data.MySqlClient.MySqlException mSQLException)
                {
                    // Database and other errors are shown in a message box, and the principal
                    // diagnosis, not verified, is then reported as not found.
                    System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                    return "X-0-11-X";
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                    return "X-0-11-X";
                }
                finally
                {
                    mMySqlConnection.Close();
                }
                // After checking the code is within the database
            }
            // Reached only when every rule passed and the principal diagnosis row was found.
            return "valid";
        }
        /// <summary>
        /// Writes the grid's header texts and then its rows as comma-separated lines. Every value
        /// is put in double quotes, with any quote inside doubled, so a comma inside a value does
        /// not split it.
        /// </summary>
        public void ExportGridToCsv(string filePath, System.Windows.Forms.DataGridView dataGridView)
        {
            string delimiter = ",";
            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            //Build the header (with double-quotes to be safe)
            for (int i = 0; i < dataGridView.Columns.Count; i++)
            {
                // The last column gets no trailing delimiter, so each line has one comma fewer
                // than its column count.
                if (i == dataGridView.Columns.Count - 1)
                    sb.Append("\"" + dataGridView.Columns[i].HeaderText.Replace("\"", "\"\"") + "\"");
                else
                    sb.Append("\"" + dataGridView.Columns[i].HeaderText.Replace("\"", "\"\"") + "\"" + delimiter);
            }
            sb.AppendLine();

            //Build the data rows.  Add double quotes in case there are commas inside
            for (int i = 0; i < dataGridView.Rows.Count - 1; i++)
            {
                // The loop stops one short of Rows.Count, so the grid's last row is not written.
                System.Windows.Forms.DataGridViewRow rowData = dataGridView.Rows[i];

                for (int j = 0; j < dataGridView.Columns.Count; j++)
                {
                    // A null cell value becomes an empty quoted field, since Convert.ToString
                    // returns an empty string for null.
                    if (j == dataGridView.Columns.Count - 1)
                        sb.Append("\"" + Convert.ToString(rowData.Cells[j].Value).Replace("\"", "\"\"") + "\"");
                    else
                        sb.Append("\"" + Convert.ToString(rowData.Cells[j].Value).Replace("\"", "\"\"") + "\"" + delimiter);
                }
                sb.AppendLine();
            }

            // Replaces any existing file at filePath with the whole text at once.
            System.IO.File.WriteAllText(filePath, sb.ToString());
        }
        /// <summary>
        /// Writes each inner list as one line, with every field in double quotes, inner quotes
        /// doubled and null written as an empty field, so a"b becomes "a""b". Lines may differ in
        /// length, no header is added beyond what records holds, and an empty inner list gives a
        /// blank line.
        /// </summary>
        public void WriteCSV(string filePath, System.Collections.Generic.List<System.Collections.Generic.List<string>> records, string delimiter)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();

            for (int i = 0; i < records.Count; i++)
            {
                System.Collections.Generic.List<string> fields = records[i];

                for (int j = 0; j < fields.Count; j++)
                {
                    if (j == fields.Count - 1)
                        sb.Append("\"" + (fields[j] ?? "").Replace("\"", "\"\"") + "\"");
                    else
                        sb.Append("\"" + (fields[j] ?? "").Replace("\"", "\"\"") + "\"" + delimiter);
                }
                sb.AppendLine();
            }
            System.IO.File.WriteAllText(filePath, sb.ToString());
        }
        /// <summary>
        /// Returns the header names as the first list, then one list per data record, each holding
        /// the header's field count. The CsvReader is told the file has headers and uses the given
        /// delimiter, and the using block disposes it when reading ends.
        /// </summary>
        public System.Collections.Generic.List<System.Collections.Generic.List<string>> ReadCSV(string filePath, char delim)
        {
            System.Collections.Generic.List<System.Collections.Generic.List<string>> records = new System.Collections.Generic.List<System.Collections.Generic.List<string>>();

            //open the CSV file with headers
            using (LumenWorks.Framework.IO.Csv.CsvReader csv =
                   new LumenWorks.Framework.IO.Csv.CsvReader(new System.IO.StreamReader(filePath), true, delim))
            {
                int fieldCount = csv.FieldCount;

                string[] headers = csv.GetFieldHeaders();

                System.Collections.Generic.List<string> headerRow = new System.Collections.Generic.List<string>();
                for (int i = 0; i < fieldCount; i++)
                {
                    headerRow.Add(headers[i].ToString());
                }
                records.Add(headerRow);
                // Each record's fields are copied by index up to the header's field count, so
                // every returned list has the same length.
                while (csv.ReadNextRecord())
                {
                    System.Collections.Generic.List<string> fields = new System.Collections.Generic.List<string>();
                    for (int i = 0; i < fieldCount; i++)
                    {
                        fields.Add(csv[i].ToString());
                    }
                    records.Add(fields);
                }
            }
            return records;
        }
        /// <summary>
        /// Computes a tariff as a base rate plus two day adjustments and four special-case add-ons.
        /// It returns the seven parts, each formatted with two decimals in the current culture and
        /// joined by " + ", then "#" and the unformatted total. adl, adl2 and lostxt are parsed
        /// before any other check, so a non-numeric value throws even when the empty-field shortcut
        /// below applies.
        /// </summary>
        public string calculateTariff(string ownership, string regional, string hclass, string tclass, string unucbg, string unusa, string unuch, string unusp, string unusr, string unusi, string unusd, string adl, string adl2, string lostxt)
        {
            double TD = 0;
            double SDAUC = 0; //Single day adjustment under 42
            double CDAUC = 0; // Child day adjustment under 103 and Single day adjustment more than 102
            double SPSC1 = 0; // calculate surgical special cases for VS
            double SPSC2 = 0;// calculate surgical special cases for S
            double SPSC3 = 0;// calculate surgical special cases for M
            double SPSC4 = 0; // calculate surgical special cases for L
            double TOTAL = 0;
            double TARIFF = 879103; //2015-1101
            double mSDAC = 0.375; //2016-1121
            double mCDAC = 0.25;//2016-1121
            double LOSTX = 0;
            string CVS = ""; //column for the tariff calculations 2015-1101
            string strSPSC = ""; // column for the special cases


            double ADL1 = ADLscore(adl);
            double ADL2 = ADLscore(adl2);
            LOSTX = System.Convert.ToDouble(lostxt);
            // A LOS above 180, e.g. 200, is treated as 180, which bounds both day adjustments.
            if (LOSTX > 180)
            {
                LOSTX = 180;
            }
            // With any of the four class fields empty no column can be named, so seven zero parts
            // and a total of 0 are returned without a database call.
            if (string.IsNullOrEmpty(ownership)  | string.IsNullOrEmpty(regional) | string.IsNullOrEmpty(hclass) | string.IsNullOrEmpty(tclass) )
            {
                return TD.ToString("N2") + " + " + SDAUC.ToString("N2") + " + " + CDAUC.ToString("N2") + " + " + SPSC1.ToString("N2") + " + " + SPSC2.ToString("N2") + " + " + SPSC3.ToString("N2") + " + " + SPSC4.ToString("N2") + "#" + 0;
            }

            //Compose the column name for the sql statement
            CVS = "O" + ownership + "R" + regional + "H" + hclass + "T" + tclass;

            // The column name joins the four fields behind fixed letters: ownership "1", regional
            // "2", hclass "A" and tclass "3" give O1R2HAT3. It is backtick-quoted because a column
            // name cannot be passed as a parameter.
            try
            {
                mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                mMySqlConnection.Open();
                strSQL = "Select " + QuoteIdentifier(CVS) + " from ina_tariff  WHERE INACBG = @cbg";
                mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                mMySqlCommand.Parameters.AddWithValue("@cbg", unucbg);
                reader = mMySqlCommand.ExecuteReader();
                // If no row matches the CBG, TD stays 0, and so does every special-case add-on,
                // since each one multiplies TD.
                if (reader.Read())
                {
                    TD = Convert.ToDouble(reader[CVS].ToString().Trim());
                }
                reader.Close();
            }
            catch (MySql.Data.MySqlClient.MySqlException mSQLException)
            {
                // Without its tariff no total is given: the error is shown, then passed on.
                System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                throw;
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                throw;
            }
            finally
            {
                mMySqlConnection.Close();
            }
            // Example: LOS 50 and ADL1 0.5 (adl 30) give 0.375 * 0.5 * 8 * 879103 = 1,318,654.50.
            // A LOS above 102 fixes the day count at 60.
            if (unusa.StartsWith("S")) //2015-1101
            {
                if (LOSTX > 102) { SDAUC = mSDAC * ADL1 * 60 * TARIFF; }
                else { SDAUC = mSDAC * ADL1 * (LOSTX - 42) * TARIFF; }
            }
            // Example: LOS 200, capped to 180, gives 77 days; ADL2 1 (adl 50) then gives 0.25 * 1
            // * 77 * 879103 = 16,922,732.75.
            if (unuch.StartsWith("C")) //2015-1101
            {
                CDAUC = mCDAC * ADL2 * (LOSTX - 103) * TARIFF;
            }
            // All four special-case lookups read the same column, named by "H" plus hclass.
            strSPSC = "H" + hclass;
            // A code is looked up only when it is not the text "None", and the factor found is
            // multiplied by TD. Unlike the base lookup, errors here are shown but not rethrown, so
            // a failed lookup leaves that part at 0 and the calculation goes on.
            if (!unusp.Equals("None"))
            {
                try
                {
                    mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                    mMySqlConnection.Open();
                    strSQL = "Select " + QuoteIdentifier(strSPSC) + " from ina_specialgroups  WHERE code2 = @code2";
                    mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                    mMySqlCommand.Parameters.AddWithValue("@code2", unusp);
                    reader = mMySqlCommand.ExecuteReader();
                    if (reader.Read())
                    {
                        SPSC1= TD * Convert.ToDouble(reader[strSPSC].ToString().Trim());
                    }
                    reader.Close();
                }
                catch (MySql.Data.MySqlClient.MySqlException mSQLException)
                {
                    System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                }
                finally
                {
                    mMySqlConnection.Close();
                }
            }
           
            // Same lookup for unusr, with the result in SPSC2.
            if (!unusr.Equals("None"))
            {
                try
                {
                    mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                    mMySqlConnection.Open();
                    strSQL = "Select " + QuoteIdentifier(strSPSC) + " from ina_specialgroups  WHERE code2 = @code2";
                    mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                    mMySqlCommand.Parameters.AddWithValue("@code2", unusr);
                    reader = mMySqlCommand.ExecuteReader();
                    if (reader.Read())
                    {
                        SPSC2 = TD * Convert.ToDouble(reader[strSPSC].ToString().Trim());
                    }
                    reader.Close();
                }
                catch (MySql.Data.MySqlClient.MySqlException mSQLException)
                {
                    System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                }
                finally
                {
                    mMySqlConnection.Close();
                }
            }
            // Same lookup for unusi, with the result in SPSC3.
            if (!unusi.Equals("None"))
            {
                try
                {
                    mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                    mMySqlConnection.Open();
                    strSQL = "Select " + QuoteIdentifier(strSPSC) + " from ina_specialgroups  WHERE code2 = @code2";
                    mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                    mMySqlCommand.Parameters.AddWithValue("@code2", unusi);
                    reader = mMySqlCommand.ExecuteReader();
                    if (reader.Read())
                    {
                        SPSC3 = TD * Convert.ToDouble(reader[strSPSC].ToString().Trim());
                    }
                    reader.Close();
                }
                catch (MySql.Data.MySqlClient.MySqlException mSQLException)
                {
                    System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                }
                finally
                {
                    mMySqlConnection.Close();
                }
            }
            // Same lookup for unusd, with the result in SPSC4.
            if (!unusd.Equals("None"))
            {
                try
                {
                    mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                    mMySqlConnection.Open();
                    strSQL = "Select " + QuoteIdentifier(strSPSC) + " from ina_specialgroups  WHERE code2 = @code2";
                    mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                    mMySqlCommand.Parameters.AddWithValue("@code2", unusd);
                    reader = mMySqlCommand.ExecuteReader();
                    if (reader.Read())
                    {
                        SPSC4 = TD * Convert.ToDouble(reader[strSPSC].ToString().Trim());
                    }
                    reader.Close();
                }
                catch (MySql.Data.MySqlClient.MySqlException mSQLException)
                {
                    System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                }
                finally
                {
                    mMySqlConnection.Close();
                }
            }


            // Example: TD 1,000,000 with only the 1,318,654.50 single-day part gives "1,000,000.00
            // + 1,318,654.50 + 0.00 + 0.00 + 0.00 + 0.00 + 0.00#2318654.5".
            TOTAL = TD + SDAUC + CDAUC + SPSC1+ SPSC2 + SPSC3 + SPSC4;
            return TD.ToString("N2") + " + " + SDAUC.ToString("N2") + " + " + CDAUC.ToString("N2") + " + " + SPSC1.ToString("N2") + " + " + SPSC2.ToString("N2") + " + " + SPSC3.ToString("N2") + " + " + SPSC4.ToString("N2") + "#" + TOTAL;
        }
        /// <summary>
        /// Reads a CBG's base tariff and average length of stay from dornelio_tariff. It returns
        /// TD, SDAUC and CDAUC with two decimals, then "#" and the total, then "#" and ALOS. The
        /// day adjustments are not calculated in this overload, so the middle two parts are 0.00
        /// and the total equals TD. The ADL and LOS text must still parse, or the method throws
        /// before any query.
        /// </summary>
        public string calculateTariff(string unucbg, string unusa, string unuch, string adl, string adl2, string lostxt)
        {
            double TD = 0;
            double SDAUC = 0; //Single day adjustment under 42
            double CDAUC = 0; // Child day adjustment under 103 and Single day adjustment more than 102
            double ALOS = 0; // average length of stay
            double TARIFF = 879103; //2015-1101
            double mSDAC = 0.375; //2016-1121
            double mCDAC = 0.25;//2016-1121
            double LOSTX = 0;

            double ADL1 = ADLscore(adl);
            double ADL2 = ADLscore(adl2);
            LOSTX = System.Convert.ToDouble(lostxt);
            if (LOSTX > 180)
            {
                LOSTX = 180;
            }
            try
            {
                mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                mMySqlConnection.Open();
                strSQL = "Select tariff,alos from dornelio_tariff  WHERE unucbg = @cbg";
                mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                mMySqlCommand.Parameters.AddWithValue("@cbg", unucbg);
                reader = mMySqlCommand.ExecuteReader();
                // With no matching row, the tariff, ALOS and total all come back as 0.
                if (reader.Read())
                {
                    TD = reader.GetDouble("tariff");
                    ALOS = reader.GetDouble("alos");
                }
                reader.Close();
            }
            catch (MySql.Data.MySqlClient.MySqlException mSQLException)
            {
                // Without its tariff no total is given: the error is shown, then passed on.
                System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                throw;
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, "General Error");
                throw;
            }
            finally
            {
                mMySqlConnection.Close();
            }
            // TARIFF is reused here to hold the total.
            TARIFF = TD + SDAUC + CDAUC;
            return TD.ToString("N2") + " + " + SDAUC.ToString("N2") + " + " + CDAUC.ToString("N2") + "#" + TARIFF + "#" + ALOS.ToString();
        }
        /// <summary>
        /// Wraps a name in backticks and doubles any backtick inside it, so H`A becomes `H``A`, and
        /// the name stays one MySQL identifier.
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            return "`" + name.Replace("`", "``") + "`";
        }
        /// <summary>
        /// Maps a numeric score to a multiplier by bands: 12 to under 24 gives 0.25, 24 to under 36
        /// gives 0.5, 36 to under 48 gives 0.75, and 48 to under 61 gives 1. Anything else, such as
        /// 11 or 61, gives 0. Non-numeric text throws from double.Parse.
        /// </summary>
        public double ADLscore(string adl1)
        {
            double ADL = double.Parse(adl1);
            if (ADL >= 12 && ADL < 24)
            {
                return 0.25;
            }
            else if (ADL >= 24 && ADL < 36)
            {
                return 0.5;
            }
            else if (ADL >= 36 && ADL < 48)
            {
                return 0.75;
            }
            else if (ADL >= 48 && ADL < 61)
            {
                return 1;
            }
            return 0;
        }
        /// <summary>
        /// Maps each procedure code through alt_ichimap to its listed code with the dots removed,
        /// opening one connection per code.
        /// </summary>
        public System.Collections.Generic.List<string> change2icd9cm(System.Collections.Generic.List<string> procs)
        {
            System.Collections.Generic.List<string> newProcs = new System.Collections.Generic.List<string>();
            for (int i = 0; i < procs.Count; i++)
            {
                // An error is shown in a message box, and the loop goes on with the next code.
                try
                {
                    mMySqlConnection = new MySql.Data.MySqlClient.MySqlConnection(connection);
                    mMySqlConnection.Open();
                    strSQL = "Select code from alt_ichimap  WHERE ichi = @ichi ORDER BY ichi ASC";
                    mMySqlCommand = new MySql.Data.MySqlClient.MySqlCommand(strSQL, mMySqlConnection);
                    // The code is trimmed before lookup, so " X1 " matches the row for "X1".
                    mMySqlCommand.Parameters.AddWithValue("@ichi", procs[i].Trim());
                    reader = mMySqlCommand.ExecuteReader();
                    // Only the first row returned is used. A code with no match adds nothing, so
                    // the result can be shorter than procs and its positions may no longer line up
                    // with the input.
                    if (reader.Read())
                    {
                        newProcs.Add(reader.GetString("code").Trim().Replace(".", ""));
                    }                    
                    reader.Close();
                }
                catch (MySql.Data.MySqlClient.MySqlException mSQLException)
                {
                    System.Windows.Forms.MessageBox.Show(mSQLException.Message, "SQL Error");
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "General Error sni kan?");
                }
                finally
                {
                    mMySqlConnection.Close();
                }
                // After checking the code is within the database
            }
            return newProcs;
        }
    }
}
