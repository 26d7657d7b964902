/*
 * Assigns a DRG string (CMG-type-code-severity) to a case from its diagnosis and procedure codes,
 * using MySQL lookup tables. GetDRG reads the candidate DRGs of the principal diagnosis from the
 * inpatient or outpatient column and narrows several candidates with PruneDRGs, then RuleGrouper.
 * For inpatients it raises severity from secondary diagnoses that IgnoreSecondary does not
 * exclude. It then walks the procedures ordered by class, using hierarchy tables through
 * GetDRGPCat and ShouldReplace to pick a procedure DRG, and checks the DRG type against the
 * expected one. Errors return sentinel strings and set the ref message through CloseError or
 * Warning; the connection fields and commandString are shared instance state that helpers
 * overwrite.
 */
using System;
using System.Data;
using MySql.Data.MySqlClient;  
using System.Windows.Forms;
using System.Collections.Generic;

namespace xengine
{
    // Find a DRG for a given set of diagnoses and procedures.
    public class DrgGrouper
    {
        /* Constants */

        public const int DRGTypeInProc = 1;
        /// <summary>
        /// DRG type numbers, compared with the second dash-separated field that the DRG struct
        /// parses into DRGType; the end of GetDRG derives an expected type from these and compares
        /// it with the chosen DRG.
        /// </summary>
        public const int DRGTypeOutMajor = 2;
        public const int DRGTypeOutSig = 3;
        public const int DRGTypeInMed = 4;
        public const int DRGTypeOutMed = 5;
        public const int DRGTypeInBirth = 6;
        public const int DRGTypeOutBirth = 7;
        public const int DRGTypeInNewborn = 8;  // added for newborns
        public const int DRGTypeOutNewborn = 9; // added for newborns
        /// <summary>
        /// Set by both DRG constructors when a string cannot be parsed.
        /// </summary>
        public const int DRGTypeError = 0;

        /// <summary>
        /// CMG codes are the first field of a DRG string; PruneDRGs filters candidates by these
        /// first letters (V and W by sex, P by newborn status), and Childbirth exempts a diagnosis
        /// DRG from the no-procedure type check.
        /// </summary>
        public const string CMG_Childbirth = "O";
        public const string CMG_Newborn = "P";
        public const string CMG_Female = "W";
        public const string CMG_Male = "V";

        /// <summary>
        /// Outpatients keep severityNone; inpatients start at severityMinor and take the highest
        /// Severity value read for any secondary diagnosis that is not excluded.
        /// </summary>
        public const int severityNone = 0;
        public const int severityMinor = 1;
        public const int severityModerate = 2;
        public const int severityMajor = 3;

        /// <summary>
        /// Parsing NO_DRG with the one-argument DRG constructor fails on its last field, giving
        /// CMGCode "0" and DRGTypeError; GetDRG uses that as the starting procedure DRG.
        /// </summary>
        public const string NO_DRG = "X-0-00-X";
        public const string DRG_DIAG_INVAL = "X-0-20-X";
        public const string DRG_OUT_IN = "X-0-19-X";
        /// <summary>
        /// Short forms without a severity field; PruneDRGs matches them as whole candidate entries.
        /// </summary>
        public const string DRG_DIAG_INVAL_BIRTH_SHORT = "X-0-15";
        public const string DRG_DIAG_INVAL_NOT_NEWBORN_SHORT = "X-0-14";
        
        /// <summary>
        /// Shared by all instances; supplies the connection string and the diagnosis table name.
        /// </summary>
        public static myglobal Globals = new myglobal ();
        
        // databse connection object and associated variables
        public MySqlConnection dbConnection = null;
        /// <summary>
        /// Each query helper assigns a new connection to its own field and closes it in finally:
        /// dbConnection2 for secondary-diagnosis severities, dbConnection4 in IgnoreSecondary,
        /// dbConnection5 in GetDRGPCat; OpenDB, SelectFromSheet and GetDRG's own queries replace
        /// dbConnection, so CloseError closes whichever connection was assigned there last.
        /// </summary>
        public MySqlConnection dbConnection2 = null;   // auxiliary connection for second queries
        public MySqlConnection dbConnection3 = null;   // auxiliary connection for second queries
        public MySqlConnection dbConnection5 = null;   // auxiliary connection for third queries
        public MySqlConnection dbConnection4 = null;   // auxiliary connection for fourth queries
        public MySqlConnection dbConnectionS = null;   // auxiliary connection for queries in GetApprCMGS
        /// <summary>
        /// Read once from Globals when the instance is created; every new connection uses it.
        /// </summary>
        private string connection = Globals.getCon();

        /// <summary>
        /// IgnoreSecondary and GetDRGPCat overwrite this field, so GetDRG rebuilds its query text
        /// before each of its own queries.
        /// </summary>
        private String commandString;
        // Obtain the DRG for a patient as defined by diagnoses and procedures.        
        public string GetDRG (List<string> diags, List<string> procs,
                              bool isInpatient, bool isNewborn, bool isYoung,
                              bool isOld, bool isMale, ref string message)
        {
            // Returns a DRG string or a sentinel code; message holds only the last error or
            // warning text, because each one overwrites the previous one. diags[0] is read as the
            // principal diagnosis.
            dbConnection = null;

            DRG thisDRG = new DRG();

            // remove dots from the codes
            for (int i = 0; i < diags.Count; i++)
                diags[i] = diags[i].Replace(".", "");
            // Both lists are edited in place, so the caller sees the undotted codes, and procs is
            // later replaced with the ordered procedure list.
            for (int i = 0; i < procs.Count; i++)
                procs[i] = procs[i].Replace(".", "");
            
            try
            {
                message = "";
                // OpenDB only proves the database can be reached; its connection is closed and
                // replaced before the first lookup.
                if (!OpenDB ( ref message))
                    return CloseError("Cannot open Databse" + message, false, "Database Error", ref message);
                
                // Names the table column to read, so inpatient and outpatient cases take their
                // candidate DRGs from different columns of the diagnosis and procedure tables.
                string pat = isInpatient ? "Inpatient" : "Outpatient";
                
                // create rule grouper object
                RuleGrouper rls = new RuleGrouper(diags, procs);

                string DRGInSub = "";
                // Outpatients keep this value to the end, so their DRGs carry severity 0.
                int severity = severityNone;
                
                // find the diagnosis CMG and severity
                commandString = "SELECT Severity," + pat + " FROM "
                                + Globals.myDiag () + " WHERE Code=@code";                
               
                // create command and reader and open connection
                MySqlDataReader dbdatareader_1 = null;
                dbConnection.Close();
                dbConnection = null;
                
                try
                {
                    dbConnection = new MySqlConnection(connection);
                    dbConnection.Open();
                    
                    MySqlCommand dbcmd_1 = new MySqlCommand(commandString, dbConnection);
                    // Column 1 holds one DRG or a comma-separated list of candidates for the
                    // principal diagnosis.
                    dbcmd_1.Parameters.AddWithValue("@code", diags[0]);
                    dbdatareader_1 = dbcmd_1.ExecuteReader();
                    
                    // If the code is missing or the query throws, DRGInSub stays empty and the
                    // empty check below returns NO_DRG with "No diagnoses retained by rules".
                    if (dbdatareader_1.Read())
                    {
                        if (isInpatient)
                            severity = severityMinor;
                        DRGInSub = dbdatareader_1.GetString(1);
                    }
                }
                catch (Exception exc) { }
                finally { dbdatareader_1.Close(); dbConnection.Close(); }
                
                
                // in case several codes are possible  apply rules for inpatient
                if (-1 != DRGInSub.IndexOf(','))
                    DRGInSub = PruneDRGs(DRGInSub, isInpatient, isNewborn, isMale, ref message);
                                          
                // in case there is a choice, apply rules
                if (-1 != DRGInSub.IndexOf(','))
                {
                    // RuleGrouper was built from the undotted codes; its rules run only when
                    // PruneDRGs still left more than one candidate.
                    DRGInSub = rls.PruneByRules(DRGInSub);
                }
                
                // error and return
                if (DRGInSub == NO_DRG)
                    return CloseError(message, true, NO_DRG, ref message);

                // Empty here means the principal diagnosis had no row or the rules removed every
                // candidate.
                if (DRGInSub.Equals(""))
                    return CloseError("No diagnoses retained by rules", true, NO_DRG, ref message);
                
                // in case there is still a choice
                if (-1 != DRGInSub.IndexOf(','))
                    return CloseError("Cannot choose between diagnoses " + DRGInSub, true, "X-0-00-Xno diag3", ref message);

                // additional diagnoses
                if (isInpatient)
                {
                    // Reset here whether or not the principal row was found, so a secondary with
                    // severity 0 cannot lower the result below minor.
                    severity = severityMinor;

                    // for all diagnoses
                    for (int i = 1; i <= diags.Count - 1; i++)
                    {
                        // check for exclusions
                        if (IgnoreSecondary(diags[i], diags[0]))
                        {
                            // A secondary excluded for this principal adds no severity and raises
                            // no warning.
                            continue;
                        }
                        // Rebuilt on every pass because IgnoreSecondary has just overwritten
                        // commandString.
                        commandString = "SELECT Severity FROM "
                                         + Globals.myDiag () + " WHERE Code=@code";
                        
                        // create command and reader and open connection
                        MySqlDataReader dbdatareader_2 = null;
                        
                        try
                        {
                            dbConnection2 = new MySqlConnection(connection);
                            dbConnection2.Open();
                            
                            MySqlCommand dbcmd_2 = new MySqlCommand(commandString, dbConnection2);
                            dbcmd_2.Parameters.AddWithValue("@code", diags[i]);
                            dbdatareader_2 = dbcmd_2.ExecuteReader();
                            
                            if (dbdatareader_2.Read())
                            {
                                // The highest value wins: secondaries with severities 2 and 3 give
                                // 3. A non-numeric Severity throws, the exception is swallowed,
                                // and severity stays unchanged.
                                int sev = Int32.Parse(dbdatareader_2.GetString(0));
                                if (sev > severity)
                                    severity = sev;
                            }
                            else
                            {
                                // Overwrites message, so only the last such warning is kept.
                                Warning("Secondary diagnosis " + diags[i] + " not found in table Diagnosis: ignored", ref message);
                            }
                        }
                        catch (Exception exc) { }
                        finally { dbdatareader_2.Close(); dbConnection2.Close(); }
                    }
                }


                // The two-argument constructor takes CMG, type and code and ignores any fourth
                // token, so "B-4-07" with severity 2 becomes B, 4, 7, 2.
                thisDRG = new DRG (DRGInSub, severity);

                // error and return
                if (thisDRG.CMGCode.Equals ("0"))
                    return CloseError("DRG " + DRGInSub + " cannot be parsed", true, "X-0-00-Xcmg 0", ref message);

                // An X-CMG candidate such as DRG_DIAG_INVAL_BIRTH_SHORT parses, so "X-0-15" is
                // returned as "X-0-15-9" with message "Error".
                if (thisDRG.CMGCode.Equals ("X"))
                {
                    dbConnection.Close();
                    message = "Error";
                    thisDRG.severity = 9;
                    return thisDRG.ToString();
                }

                // apply newborn-specific rules
                
                if (isNewborn)
                {
                    // Newborns must end with a P CMG and are returned with the diagnosis DRG,
                    // without looking at procedures.
                    if (thisDRG.CMGCode == CMG_Newborn)
                        return thisDRG.ToString();
                    else
                        return CloseError ("newborn with non newborn DRG: " + thisDRG.ToString(), true, DRG_DIAG_INVAL, ref message);
                }
                else
                {
                    if (thisDRG.CMGCode == CMG_Newborn)
                        return CloseError("Non-newborn with newborn DRG: " + thisDRG.ToString(), true, DRG_DIAG_INVAL, ref message);
                }

                
                // look up the procedures
                bool smallProc = false, largeProc = false, day2Proc = false, day4Proc = false;
                // spTerm and lpTerm record whether the current procedure DRG has the inpatient or
                // the outpatient birth type; they are recomputed after every accepted procedure.
                bool spTerm = false, lpTerm = false;

                // isBirth becomes true once any procedure passes the class filters, and it chooses
                // between the no-procedure and the with-procedure results below.
                bool isBirth = false;
                
                // If no procedure replaces this value, its DRGTypeError type cannot match any
                // expected type in the final check.
                DRG prDRG = new DRG (NO_DRG);
                
                // default for pcat (from procedure table, used in pruning by rules)
                int pcat = 11;
                // Same defaults that GetDRGPCat leaves when a hierarchy row is missing.
                int numProc = -1;
                
                // With no procedures, the diagnosis DRG is checked and returned.
                if (0 != procs.Count)
                {
                    // correct and order the procedures by class removing non accepted procedures
                    
                    commandString = null;
                    // Builds one parameterised SELECT per code joined by UNION; concatenating onto
                    // null starts from an empty string. For two codes the text is "SELECT Class,
                    // Code ... @code0 UNION SELECT Class, Code ... @code1" before ORDER BY Class
                    // is added.
                    int cpc = procs.Count;
                    List<string> procCodes = new List<string>(procs);
                    for (int i = 0; i < cpc; i++)
                    {
                        commandString += "SELECT Class, Code FROM alt_procedures WHERE Code=@code" + i;
                        
                        if (i < cpc - 1)
                            commandString += " UNION ";
                    }
                    // procCodes keeps the original codes for the parameters; procs is refilled
                    // from the query, so codes absent from alt_procedures disappear, UNION drops
                    // duplicate rows, and the first row by Class becomes the main procedure
                    // procs[0].
                    procs.Clear();
                    
                    // add new ordered procedures
                    MySqlDataReader dbdatareader_3 = null;
                    dbConnection = null;
                    
                    try
                    {
                        dbConnection = new MySqlConnection(connection);
                        dbConnection.Open();
                        
                        MySqlCommand dbcmd_3 = new MySqlCommand(commandString + " ORDER BY Class", dbConnection);
                        for (int i = 0; i < cpc; i++)
                            dbcmd_3.Parameters.AddWithValue("@code" + i, procCodes[i]);
                        dbdatareader_3 = dbcmd_3.ExecuteReader();

                        while (dbdatareader_3.Read())
                        {
                            procs.Add(dbdatareader_3.GetString("Code"));
                        }

                        dbdatareader_3.Close();
                    }
                    catch (Exception exc) { return CloseError("Cannot order procedures: " + exc.Message, true, NO_DRG, ref message); }
                    finally { dbConnection.Close(); }

                    // key through codes
                    MySqlDataReader dbdatareader_4 = null;

                    // Each procedure is read again through SelectFromSheet, which builds its text
                    // by concatenation, so the code is escaped; disposing the reader also closes
                    // its connection.
                    for (int i = 0; i <= procs.Count - 1; i++)
                    {
                      using (dbdatareader_4 = SelectFromSheet ("alt_procedures", "Class," + pat,"Code='" + MySqlHelper.EscapeString(procs[i]) + "'"))
                      {
                        // A missing main procedure ends grouping with the diagnosis DRG as the
                        // result and an error message; later procedures are only skipped with a
                        // warning.
                        if (!dbdatareader_4.Read())
                        {
                            if (i == 0)
                                return CloseError("Main procedure code " + procs[0] + " not found in table Procedure: using diagnosis DRG", true, thisDRG.ToString(), ref message);

                            Warning("Procedure code " + procs[i] +
                                           " not found in table Procedure: ignored", ref message);
                            continue;
                        }
                        
                        string sClass = dbdatareader_4.GetString(0);
                        // An empty Class becomes "VII", which is in the skip list below, so such a
                        // procedure is dropped after its DRG column is checked.
                        string proc_Class = "VII";
                        if (sClass.Length > 0)
                            proc_Class = sClass;


                        // Same handling as a missing row: the main procedure falls back to the
                        // diagnosis DRG, and others are skipped.
                        if (dbdatareader_4.GetString(1).Trim().Equals(""))
                        {
                            if (i == 0)
                                return CloseError("Main procedure code " + procs[0] + " has no " + pat + " DRG: using diagnosis DRG", true, thisDRG.ToString(), ref message);
                            
                            Warning("Procedure code " + procs[i] +
                                           " has no " + pat + " DRG: ignored", ref message);
                            continue;
                        }

                        string procDRG = dbdatareader_4.GetString(1);
                        string hier = null;

                        // Several candidate DRGs: if the diagnosis DRG without severity occurs in
                        // the list, it is taken; otherwise PruneDRGs and then the rules must
                        // reduce the list to a single DRG, or grouping ends with NO_DRG.
                        if (-1 != procDRG.IndexOf(','))
                        {
                            string cmg = thisDRG.ToStringNoSev();
  
                            int index2 = procDRG.IndexOf(cmg);
                            if (-1 != index2)
                            {
                                procDRG = cmg;
                            }
                            else
                            {
                                procDRG = PruneDRGs(procDRG, isInpatient,
                                                          isNewborn, isMale, ref message);
                                if (-1 != procDRG.IndexOf(","))
                                {
                                    procDRG = rls.PruneByRules(procDRG);

                                    if (procDRG.Equals(""))
                                        return CloseError("No procedures retained by rules", true, NO_DRG, ref message);
                                    
                                    if (-1 != procDRG.IndexOf(","))
                                        return CloseError("Cannot resolve procedure DRGs " + procDRG + " with diganosis DRG " + thisDRG.ToString(), true, NO_DRG, ref message);
                                }
                            }
                        }
                        
                        // Procedures in these classes set no flags, cannot become prDRG and do not
                        // set isBirth.
                        if (proc_Class.Equals("VII") || proc_Class.Equals("VI") 
                              || proc_Class.Equals("IV") || proc_Class.Equals("V")
                              || proc_Class.Equals("XXIV") || proc_Class.Equals("XXV")
                              || proc_Class.Equals("XXVI")
                            )
                            continue;

                        if (isInpatient)
                        {
                            if (!(proc_Class.Equals("I") || proc_Class.Equals("II")))
                                continue;
                        }
                        
                        if (i == 0)
                        {
                            // Only the procedure at index 0 seeds prDRG, with the diagnosis
                            // severity; its hierarchy position is looked up only when other
                            // procedures follow, with the table chosen by its class and the care
                            // setting.
                            prDRG = new DRG (procDRG, severity);
                            
                            if (procs.Count > 1)
                            {
                                if (proc_Class.Equals("I"))
                                {
                                    if (isInpatient)
                                        hier = "alt_hierarchy1";
                                    else
                                        hier = "alt_hierarchy3";
                                }
                                else if (proc_Class.Equals("II"))
                                {
                                    if (isInpatient)
                                        hier = "alt_hierarchy1";
                                    else
                                        hier = "alt_hierarchy2";
                                }
                                else if (proc_Class.Equals("III"))
                                {
                                    hier = "alt_hierarchy3";
                                }
                                else
                                    hier = "";

                                if (!hier.Equals(""))
                                {
                                    // pcat and numProc become the reference that later procedures
                                    // must beat in ShouldReplace.
                                    GetDRGPCat(prDRG, hier, ref pcat, ref numProc);
                                }
                                else
                                {
                                    pcat = 11;
                                    numProc = -1;
                                }
                            }
                        }
                        else
                        {
                            // number of procedure in hierarchy apply hierachy rules

                            if (smallProc)
                            {
                                if (isInpatient)
                                    hier = "alt_hierarchy1";
                                else
                                    hier = "alt_hierarchy3";
                            }
                            else if (largeProc)
                            {
                                if (isInpatient)
                                    hier = "alt_hierarchy1";
                                else
                                    hier = "alt_hierarchy2";
                            }
                            else if (day2Proc)
                            {
                                hier = "alt_hierarchy3";
                            }
                            else
                                hier = "";
                            
                            // Later procedures pick the hierarchy table from flags set by earlier
                            // accepted procedures, not from their own class; with no flag set they
                            // cannot replace prDRG.
                            if (!hier.Equals(""))
                            {
                                DRG tempDRG = new DRG(procDRG, severity);
                                int pcat2 = 0;
                                int num2 = 0;

                                GetDRGPCat(tempDRG, hier, ref pcat2, ref num2);
                                
                                // num2 stays -1 when the hierarchy table has no usable row for
                                // this DRG, and then the candidate is not compared.
                                if (num2 >= 0)
                                {
                                    // The candidate replaces the current procedure DRG together
                                    // with its category and position, so the next comparison uses
                                    // the new winner.
                                    if (ShouldReplace (pcat2, tempDRG.CMGCode, num2, pcat,
                                                       prDRG.CMGCode, numProc, thisDRG.CMGCode))
                                    {
                                        prDRG = tempDRG;
                                        pcat = pcat2;
                                        numProc = num2;
                                    }
                                }
                            }
                        }

                        // Reached only by procedures that passed the class filters.
                        isBirth = true;
                        
                        // Computed from prDRG as it stands after this procedure, whether or not
                        // this procedure replaced it.
                        if (prDRG.DRGType == DrgGrouper.DRGTypeInBirth)
                            spTerm = true;
                        else
                            spTerm = false;

                        if (prDRG.DRGType == DrgGrouper.DRGTypeOutBirth)
                            lpTerm = true;
                        else
                            lpTerm = false;

                        // procedure flags
                        if (proc_Class.Equals("I"))
                        {
                          smallProc = true;
                          if (!isInpatient)
                          {
                             return CloseError("Procedure " + procs[i] + " invalid for inpatient", true, DRG_OUT_IN, ref message);
                          }
                        } 
                        
                        if (proc_Class.Equals("II"))
                            largeProc = true;
                        
                        if (proc_Class.Equals("III"))
                            day2Proc = true;
                      }
                    }
                }
                else
                {
                    isBirth = false;
                }


                // return the answer
                
                // no procedures
                int ans;
                // No procedure was accepted, so the diagnosis DRG is returned if its type matches
                // the type expected for the setting.
                if (!isBirth)
                {
                  if (isInpatient)
                  {
                     ans = DRGTypeInMed;
                     // Inpatients expect DRGTypeInMed; a childbirth CMG is accepted with any type.
                     if (thisDRG.DRGType != ans && thisDRG.CMGCode != DrgGrouper.CMG_Childbirth)
                     {
                        System.Windows.Forms.MessageBox.Show("???1 " + isBirth.ToString() + " " + prDRG.DRGType.ToString() + " " + ans.ToString()) ;
                        return CloseError ("Diagnosis DRG " + thisDRG.ToString() + 
                                           " with no procedures should have DRG type of " + DRGTypeInMed.ToString(), true, "X-0-18-X", ref message);
                     }

                     dbConnection.Close();
                     return thisDRG.ToString();
                  }                        
                  // outpatient without procedures
                  else                        
                  {
                     // Outpatients expect DRGTypeOutSig for CMG "C" and DRGTypeOutMed otherwise,
                     // again with childbirth exempt.
                     if (thisDRG.CMGCode.Equals("C")) 
                        ans = DRGTypeOutSig;                     
                     else
                        ans = DRGTypeOutMed;
                        
                     if (thisDRG.DRGType != ans && thisDRG.CMGCode != DrgGrouper.CMG_Childbirth)
                     {
                        System.Windows.Forms.MessageBox.Show("???2 " + isBirth.ToString() + " " + prDRG.DRGType.ToString() + " " + ans.ToString()) ;
                        return CloseError ("Diagnosis DRG " + thisDRG.ToString() + 
                                           " with no procedures should have DRG type of " + DRGTypeOutMed.ToString(), true, "X-0-18-X", ref message);
                     }
                                           
                     dbConnection.Close();
                     return thisDRG.ToString();
                  }
               }
               
               // with procedures
               if (smallProc)
               {
                  if (spTerm)
                     ans = DRGTypeInBirth;  
                  else
                     ans = DRGTypeInProc;
               }
               else if (largeProc)
               {
                  if (isInpatient)
                  {
                     if (spTerm)
                        ans = DRGTypeInBirth;
                     else
                        ans = DRGTypeInProc;
                  }
                  else
                  {
                     if (lpTerm)
                        ans = DRGTypeOutBirth;
                     else
                        ans = DRGTypeOutMajor;  
                  }
               }
               else if (isInpatient)
               {
                  ans = DRGTypeInMed;
               }
               else if (day2Proc)
               {
                  ans = DRGTypeOutSig;
               }
               else
               {
                  // Outpatient whose accepted procedures are only in classes outside the skip list
                  // and I, II and III.
                  ans = DRGTypeOutMed; 
                  if (day4Proc)
                  {
                     prDRG = new DRG (NO_DRG);   
                  }   
               }
                  
               
               // checking DRG type           
               if (prDRG.DRGType != ans)
               {
                  System.Windows.Forms.MessageBox.Show("Missmatch " + prDRG.DRGType.ToString() + " " + ans.ToString()) ;
                  // Passing false leaves dbConnection to the outer finally; a prDRG still holding
                  // the NO_DRG value has DRGTypeError and fails this check.
                  return CloseError ("Main procedure DRG " + prDRG.ToString () + 
                                     " expected to have DRG type of " + ans.ToString(), false, "X-0-18-X", ref message);
               }
                        
               // The severity part comes from the diagnoses, since every procedure DRG is built
               // with the diagnosis severity.
               return prDRG.ToString ();
            }
            catch (Exception exc) 
            {                
                // Any exception not caught earlier turns into NO_DRG, with the exception text in
                // message.
                return CloseError(exc.Message, true, NO_DRG, ref message);
            }
            finally { dbConnection.Close(); }
        }

        // open the database
        private bool OpenDB ( ref string message)
        {
           // Replaces the shared dbConnection; on failure message holds the exception text and the
           // field keeps the unopened connection.
           dbConnection = null;

           try
           {
              // open database
              dbConnection = new MySqlConnection(connection);
              dbConnection.Open();
              return true;
           }
           catch (Exception exc) 
           { message = exc.Message; return false;}            
        }

        // an error 
        private string CloseError (string msg, bool close, string drg, ref string message)
        {
            // Overwrites any earlier message; the drg argument becomes GetDRG's return value, and
            // the connection is closed only when close is true.
            message = "Error: " + msg;
            
            if (close)
               dbConnection.Close();
            return drg;
        }
        
        // a warning 
        private void Warning (string msg, ref string message)
        {
            // Overwrites message too, so a later warning or error hides an earlier one.
            message = "Warning: " + msg;
        }

        /// <summary>
        /// Builds the SQL text by joining the arguments, so callers must escape any values placed
        /// in whe. This method replaces the shared dbConnection with a new one. The connection
        /// stays open while the returned reader is in use, and closing the reader closes it. If
        /// the query fails, the result is null.
        /// </summary>
        public MySqlDataReader SelectFromSheet(string sheet, string selection, string whe)
        {
           // For example ("alt_procedures", "Class,Outpatient", "Code='X1'") gives "SELECT
           // Class,Outpatient FROM alt_procedures WHERE Code='X1'".
           string commandString = "SELECT " + selection + " FROM " + sheet + " WHERE " + whe;
           
           MySqlDataReader dbdatareader = null;
           dbConnection = null;
                
           try
           {
              dbConnection = new MySqlConnection(connection);
              dbConnection.Open();
              MySqlCommand dbcmd = new MySqlCommand(commandString, dbConnection);
              dbdatareader = dbcmd.ExecuteReader(CommandBehavior.CloseConnection);
           }
           catch (Exception exc) { }
           
           return dbdatareader;
        }
        
        // Remove DRGs that do not fit the patient
        private string PruneDRGs (string diagnoses, bool isInpatient,
                                 bool isNewborn, bool isMale, ref string message)
        {
            // Input is a comma-separated candidate list; a single candidate is returned before any
            // filter runs, so it is never checked for sex or newborn status.
            char[] delm = {','};
            string[] diags = diagnoses.Split(delm);
            List<string> list = new List<string>();
            
            for (int i = 0; i <= diags.Length-1; i++)
                list.Add (diags[i]);
            
            if (1 == list.Count)
                return list[0];
            
            // set information by gender
            if (HasStartV (list))
            {
                // The sex filters run only when the matching letter is present: a male with V and
                // W candidates loses the W ones, but a male with only W candidates keeps them.
                if (isMale)
                   list.RemoveAll (StartsW);
            }
            
            if (HasStartW (list))
            {
                if (!isMale)
                   list.RemoveAll (StartsV);
            }

            // adapt to newborn/not newborn patient
            if (HasStartP (list))
            {
               // When any P candidate exists, newborns keep only P candidates and other patients
               // lose all P candidates.
               if (isNewborn)
                  list.RemoveAll (NotStartsP);
               else
                  list.RemoveAll (StartsP);
            }
            if (isNewborn)
            {
               // An error short code that fits the patient is returned alone; the opposite short
               // code is removed from the list.
               if (list.Contains (DRG_DIAG_INVAL_BIRTH_SHORT))
                  return DRG_DIAG_INVAL_BIRTH_SHORT;
               else
                  list.RemoveAll (IsNotNewbornError);
            }
            else
            {
               if (list.Contains (DRG_DIAG_INVAL_NOT_NEWBORN_SHORT))
                  return DRG_DIAG_INVAL_NOT_NEWBORN_SHORT;
               else
                  list.RemoveAll (IsNotBirthError);
            }

            if (list.Count == 1)
                return list[0];
            
            // Empty after filtering: GetDRG receives NO_DRG and returns it with this message.
            if (list.Count < 1)
            {
               message = "Internal error in PruneDRGs";
               return NO_DRG;
            }

            // return list in diagnosis format
            string s = "";
            // Joins the remaining candidates again, so ["A","B","C"] becomes "A,B,C" for the rule
            // stage.
            for (int i = 0; i <= list.Count - 2; i++)
            {
               s += list[i];
               s += ",";
            }
            s += list[list.Count - 1];
            return s;
        }
        
        /// <summary>
        /// RemoveAll predicates; they test the first letter, which is the CMG code of a candidate
        /// DRG.
        /// </summary>
        private static bool StartsV (string s) {return s.StartsWith("V");}
        private static bool StartsW (string s) {return s.StartsWith("W");}
        private static bool StartsP (string s) {return s.StartsWith("P");}
        private static bool NotStartsP (string s) {return !s.StartsWith("P");}
        private static bool IsNotNewbornError (string s) {return s == DRG_DIAG_INVAL_NOT_NEWBORN_SHORT;}
        private static bool IsNotBirthError (string s) {return s == DRG_DIAG_INVAL_BIRTH_SHORT;}
        
        private static bool HasStartV (List <string> diags)
        {
            foreach (string s in diags)
                if (s.StartsWith ("V"))
                    return true;
            return false;
        }
        
        private static bool HasStartW (List <string> diags)
        {
            foreach (string s in diags)
                if (s.StartsWith ("W"))
                    return true;
            return false;
        }
        
        private static bool HasStartP (List <string> diags)
        {
            foreach (string s in diags)
                if (s.StartsWith ("P"))
                    return true;
            return false;
        }
        
        private static bool HasStartO (List <string> diags)
        {
            foreach (string s in diags)
                if (s.StartsWith ("O"))
                    return true;
            return false;
        }

        // whether or not to ignore a secondary based on the principal
        private bool IgnoreSecondary (string secondary, string principal)
        {
            // get exclusions;
            commandString = "SELECT Principal" +
            " FROM alt_exclusions" +
            " WHERE Code=@code";

            // Joins the Principal cells of every exclusion row for the secondary code into one
            // list and tests the principal against it; if the query fails, codes stays empty and
            // the secondary is counted.
            MySqlDataReader dbdatareaderIS = null;
            String codes = "";

            try
            {
                dbConnection4 = new MySqlConnection(connection);
                dbConnection4.Open();
                MySqlCommand dbcmdIS = new MySqlCommand(commandString, dbConnection4);
                dbcmdIS.Parameters.AddWithValue("@code", secondary);
                dbdatareaderIS = dbcmdIS.ExecuteReader();
                while (dbdatareaderIS.Read())
                {
                    String lCodes = dbdatareaderIS.GetString(0);
                    if (!lCodes.Trim().Equals(""))
                    {
                        // The cells of several rows are joined into one comma-separated list.
                        codes += (codes.Length > 0 ? "," : "") + lCodes; 
                    }
                }
                dbdatareaderIS.Close();
            }
            catch (Exception exc) 
            { }
            finally { dbConnection4.Close(); }

            // True when the principal appears in the joined list, either exactly or inside a
            // range.
            return ContainsCode(codes, principal);
        }
        // whether or not a list of codes containes a principal
        private bool ContainsCode(String codes, String code)
        {
            // Entries are single codes or "start-finish" ranges; with "A01,B10-B20" and code
            // "B15", "A01" does not match and the range B10 to B20 does.
            bool contained = false;
            if (string.IsNullOrEmpty(codes))
            {
                return false;
            }
            char[] delimiter = {','};
            String[] codeCodes = codes.Split(delimiter);
            foreach (String spCode in codeCodes)
            {
                // The delimiter array is reused for '-' only after the list has been split; an
                // entry with more than two parts uses only the first two.
                delimiter[0] = '-';
                String[] range = spCode.Split(delimiter);
                if (1 == range.Length)
                {
                    if (spCode.Equals(code))
                    {
                        contained = true;
                        break;
                    }
                }
                else
                {
                    if (CodeInRange(code, range[0], range[1]))
                    {
                        contained = true;
                        break;
                    }
                }
            }        
            return contained;
        }
        // whether a diagnosis code fullfils a range
        private bool CodeInRange(String code, String start, String finish)
        {
            // Inclusive, case-sensitive comparison under the invariant culture: "B15" lies in B10
            // to B20, but "B205" sorts after "B20" and falls outside.
            return (String.Compare(start, code, false, System.Globalization.CultureInfo.InvariantCulture) <= 0) && 
                    (String.Compare(code, finish, false, System.Globalization.CultureInfo.InvariantCulture) <= 0);
        }

        // get pcat for a particular drg
        private void GetDRGPCat(DRG drg, String table, ref int pcat, ref int num)
        {
            // Returned unchanged when there is no row, a cell is blank, or the query throws; the
            // lookup key is the DRG without severity.
            pcat = 11;
            num = -1;

            commandString = "SELECT ID, PCAT FROM "
                          + table + " WHERE DRG=@drg";

            MySqlDataReader dbdatareaderPC = null;
            try
            {
                dbConnection5 = new MySqlConnection(connection);
                dbConnection5.Open();
                MySqlCommand dbcmdPC = new MySqlCommand(commandString, dbConnection5);
                dbcmdPC.Parameters.AddWithValue("@drg", drg.ToStringNoSev ());
                dbdatareaderPC = dbcmdPC.ExecuteReader();
                // Only the first matching row is used; ID becomes the position number and PCAT the
                // category.
                if (dbdatareaderPC.Read())
                {
                    if (!dbdatareaderPC.GetString(0).Trim().Equals(""))
                    {
                        // A row with a blank ID leaves num at -1, which GetDRG treats as not found
                        // in the hierarchy.
                        num = Convert.ToInt32(dbdatareaderPC.GetValue(0));
                    }
                    if (!dbdatareaderPC.GetString(1).Trim().Equals(""))
                    {
                        pcat = Convert.ToInt32(dbdatareaderPC.GetValue(1));
                    }
                }
            }
            catch (Exception exc) { }
            finally { dbdatareaderPC.Close(); dbConnection5.Close(); }
        }
        // whether to replace the first DRG and procedure with the second
        private bool ShouldReplace(int pcat1, String CMG1, int num1, int pcat, String CMG, int num, String diagCMG)
        {
            // A lower category always wins: a candidate at pcat 2 replaces a current one at pcat 3
            // whatever their CMGs.
            if (pcat < pcat1)
            {
                return false;
            }
            else if (pcat1 < pcat)
            {
                return true;
            }
            // both in same procedure group
            if (CMG.Equals(diagCMG))
            {
                // On equal categories, a DRG whose CMG matches the diagnosis CMG is preferred, and
                // among two that both match or both differ the lower position number wins, so
                // positions 5 against 7 replace.
                if (CMG1.Equals(diagCMG))
                {
                    return (num1 < num);
                }
                else
                {
                    return false;
                }
            }
            else
            {
                if (CMG1.Equals(diagCMG))
                {
                    return true;
                }
                else
                {
                    return (num1 < num);
                }
            }
        }

        // DRG object and associated functions
        struct DRG
        {
            /// <summary>
            /// Holds the parsed fields of a DRG string in the order CMG, type, code, severity.
            /// </summary>
            public String CMGCode;
            public int DRGType;
            public int DRGCode;
            public int severity;
            /// <summary>
            /// Needs four dash-separated fields with numeric type, code and severity; any failure
            /// sets every field to the error values.
            /// </summary>
            public DRG (string str)
            {
                try
                {
                    string[] tokens = str.Split ('-');
                    CMGCode = tokens[0];
                    DRGType = Int32.Parse (tokens[1]);
                    DRGCode = Int32.Parse (tokens[2]);
                    severity = Int32.Parse (tokens[3]);
                }
                catch (Exception exc)
                {
                    //set diag to non-digit DRG
                    CMGCode = "0";
                    DRGType = DRGTypeError;
                    DRGCode = 0;
                    severity = severityNone;
                }
            }
            
            /// <summary>
            /// Takes severity from sev, so three fields are enough and a fourth is ignored.
            /// </summary>
            public DRG (string str, int sev)
            {
                try
                {
                    string[] tokens = str.Split ('-');
                    CMGCode = tokens[0];
                    DRGType = Int32.Parse (tokens[1]);
                    DRGCode = Int32.Parse (tokens[2]);
                    severity = sev;
                }
                catch (Exception exc)
                {
                    //set diag to non-digit DRG
                    CMGCode = "0";
                    DRGType = DRGTypeError;
                    DRGCode = 0;
                    severity = severityNone;
                }
            }
            /// <summary>
            /// D1 and D2 set minimum digits: CMG B, type 4, code 7, severity 2 gives "B-4-07-2".
            /// </summary>
            public override string ToString()
            {
               return 
                  CMGCode + 
                  "-" + 
                  DRGType.ToString ("D1") + 
                  "-" + 
                  DRGCode.ToString ("D2") +
                  "-" +
                  severity.ToString ("D1");
            }
            /// <summary>
            /// Used for hierarchy lookups and for matching the diagnosis DRG inside a procedure's
            /// candidate list.
            /// </summary>
            public string ToStringNoSev()
            {
               return 
                  CMGCode + 
                  "-" + 
                  DRGType.ToString ("D1") + 
                  "-" + 
                  DRGCode.ToString ("D2");
            }
        }
    }
}
