using System;

namespace xengine
{
    /// <summary>
    /// Settings shared by every lookup: the MySQL connection string, taken from the environment
    /// variable XENGINE_DB and by default pointing at the MariaDB on this machine, and the name of
    /// the diagnosis table.
    /// </summary>
    public class myglobal
    {
        public string getCon()
        {
            return Environment.GetEnvironmentVariable("XENGINE_DB")
                ?? "server=localhost;port=3306;database=xengine;user id=xengine;password=xengine;SslMode=None";
        }

        public string myDiag()
        {
            return "alt_diagnoses";
        }
    }
}
