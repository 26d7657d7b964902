/*
 * Rewrites a grouping result such as "P-8-07-1" (group, then severity) into a final code. It
 * applies an ordered chain of sex, procedure, diagnosis, isYoung, dds and weight rules to one
 * inacbg variable, so each rule sees what the earlier ones produced. It then adjusts the severity
 * from the diagnoses and formats it as a suffix. The three private IsIn overloads supply the
 * membership tests: exact match in an array, any overlap between an array and a list, and any list
 * item starting with a prefix. A result with no dash after its first character comes back
 * unchanged.
 */
namespace xengine
{
    using System;
    using System.Collections.Generic;

    public class InaCbgResultProcessor
    {
        /// <summary>
        /// Exact, case-sensitive match against each array element. It is used only for the
        /// first-diagnosis check near the end of processresult2.
        /// </summary>
        private static bool IsIn(string[] s, string ss)
        {
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i].Equals(ss))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// True when any list item equals any array element. An empty array or an empty list gives
        /// false.
        /// </summary>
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
        /// Unlike the other overloads, this is a prefix test. With "O" it is true for any diagnosis
        /// code that starts with "O".
        /// </summary>
        private static bool IsIn(string s, List<string> itemlist)
        {
            for (int i = 0; i < itemlist.Count; i++)
            {
                if (itemlist[i].StartsWith(s))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// The result must have at least four dash-separated parts, or indexing its fourth part
        /// throws. Example: "P-8-07-1" gives inacbg "P-8-07" and severity "1".
        /// </summary>
        public string processresult2(string result, string sex, string dds, string weight, bool isYoung, List<string> procs, List<string> diags)
        {
            string[] codes;
            string severity = "";
            string inacbg = "";
            // IndexOf must be above 0, so a dash at position 0 is treated the same as no dash and
            // the input is returned as-is.
            if (result.IndexOf('-') > 0)
            {
                string[] parts = result.Split('-');
                // Only the first four dash-separated parts are read; any further parts are dropped
                // from the output.
                inacbg = parts[0] + "-" + parts[1] + "-" + parts[2];
                severity = parts[3];
            }
            else
            {
                return result;
            }
            // ambl and primary are matched against procs in the "34-4-11" rule, and trial is
            // matched against diags in the femaleGroups rule.
            string[] ambl = new string[] { "6370", "6371", "6372", "6373" };
            string[] primary = new string[] { "6631", "6632", "6639", "6663" };
            string[] trial = new string[] { "Z348", "Z358" };
            List<string> femaleGroups = new List<string> { 
"W-1-01", "W-1-10", "W-1-11", "W-1-12", "W-1-13", "W-1-20", "W-1-30", "W-4-10", "W-4-11", "W-4-12", "W-4-13", "W-4-14", "W-4-15", "W-4-16", "W-4-17", 
"O-6-10", "O-6-11", "O-6-12", "O-6-13", "W-2-10", "W-2-11", "W-2-12", "W-2-13", "W-2-21", "W-2-22", "W-2-23", "W-2-31", "W-2-32", "W-2-33", "W-2-34", 
"W-3-10", "W-3-11", "W-3-12", "O-7-10", "O-7-11", "O-7-12", "O-7-13", "Q-5-20", "Q-5-21", "Q-5-22", "Q-5-23", "Q-5-24"
             };
            // Sex "1" with a group in femaleGroups, a trial diagnosis or any diagnosis starting with
            // "O" is sent to "X-0-13", which later forces the "-X" suffix.
            if ((femaleGroups.Contains(inacbg) || IsIn(trial, diags) || IsIn("O", diags)) && sex.Equals("1"))
            {
                inacbg = "X-0-13";
            }
            string[] cadprocs = new string[] { "3570", "3571", "9672" };
            // Any procedure in cadprocs together with any group starting with "P-8" gives
            // "P-8-07", which the weight chain below then re-bands. Example: "P-8-13" with
            // procedure "3571" and weight "1200" ends as "P-8-04".
            if (IsIn(cadprocs, procs) && (inacbg.StartsWith("P-8") || inacbg.Equals("P-8-13")))
            {
                inacbg = "P-8-07";
            }
            // These rules run after the femaleGroups check, so a code produced here is never
            // tested against femaleGroups again.
            if (inacbg.Equals("32-4-11"))
            {
                if (sex.Equals("1"))
                {
                    inacbg = "V-4-11";
                }
                else
                {
                    inacbg = "W-4-11";
                }
            }
            if (inacbg.Equals("33-4-11"))
            {
                if (sex.Equals("1"))
                {
                    inacbg = "V-4-11";
                }
                else
                {
                    inacbg = "W-4-12";
                }
            }
            // Sex "1" with an ambl procedure gives "V-1-13", which the later maleGroups check
            // keeps because it only moves sex "2". Sex "2" with a primary procedure gives
            // "W-1-12". Otherwise the sex picks "X-0-13" or "X-0-14". Any other sex value leaves
            // "34-4-11" unchanged.
            if (inacbg.Equals("34-4-11"))
            {
                if (sex.Equals("1") && IsIn(ambl, procs))
                {
                    inacbg = "V-1-13";
                }
                else if (sex.Equals("2") && IsIn(primary, procs))
                {
                    inacbg = "W-1-12";
                }
                else if (sex.Equals("1"))
                {
                    inacbg = "X-0-13";
                }
                else if (sex.Equals("2"))
                {
                    inacbg = "X-0-14";
                }
            }
            List<string> maleGroups = new List<string> { 
"V-1-10", "V-1-11", "V-1-12", "V-1-13", "V-1-14", "V-1-15", "V-4-10", "V-4-11", "V-2-10", "V-2-11", "V-2-12", "V-2-13", "V-2-14", "V-2-15", "V-3-10", 
"V-3-11", "V-3-12"
             };
            // This runs after the "32/33/34-4-11" rules, so a "V" code given to sex "1" there
            // stays, while sex "2" on any group in maleGroups goes to "X-0-14".
            if (maleGroups.Contains(inacbg) && sex.Equals("2"))
            {
                inacbg = "X-0-14";
            }
            // "O-6-10" is in femaleGroups, so for sex "1" it has already become "X-0-13"; this
            // rule acts only for other sex values.
            if (inacbg.Equals("O-6-10") && isYoung)
            {
                inacbg = "X-0-20";
            }
            // Only one branch of this chain runs, so a code it produces is never banded again.
            // Weight is converted on each test, so a non-numeric weight throws only when one of
            // these weight branches is reached. The bands overlap at their edges, but the first
            // match wins: above 0 and below 1000, then below 1500, 2000 and 2500. Example: "1750"
            // gives "P-8-05". Zero, negative values and 2500 or more fall to the last branch.
            if (inacbg.Equals("P-8-07"))
            {
                if (((Convert.ToDouble(weight) < 1000.0) & (Convert.ToDouble(weight) > 0.0)))
                {
                    inacbg = "P-8-02";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-8-04";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-05";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-06";
                }
                else
                {
                    inacbg = "P-8-07";
                }
            }
            else if (inacbg.Equals("P-8-08"))
            {
                if (((Convert.ToDouble(weight) < 1000.0) & (Convert.ToDouble(weight) > 0.0)))
                {
                    inacbg = "P-8-03";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-8-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-13";
                }
                else
                {
                    inacbg = "P-8-08";
                }
            }
            else if (inacbg.Equals("P-8-03"))
            {
                // Above 999 the group becomes "X-0-17"; any other weight, zero included, keeps
                // "P-8-03".
                if (Convert.ToDouble(weight) > 999.0)
                {
                    inacbg = "X-0-17";
                }
                else
                {
                    inacbg = "P-8-03";
                }
            }
            else if (inacbg.Equals("P-8-11"))
            {
                // "P-8-11" is kept from 1000 to 1499 and moves up to "P-8-12" or "P-8-13" for
                // heavier weights. A weight of 999 or less, or 2500 or more, gives "X-0-17".
                if (((Convert.ToDouble(weight) < 1500.0) & (Convert.ToDouble(weight) > 999.0)))
                {
                    inacbg = "P-8-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-13";
                }
                else
                {
                    inacbg = "X-0-17";
                }
            }
            else if (inacbg.Equals("P-8-13") || inacbg.Equals("P-8-17"))
            {
                // Both groups share one banding. A weight of 2500 or more, or 0 or less, gives
                // "P-8-17" even when the group started as "P-8-13". Example: "P-8-13" with "3000"
                // becomes "P-8-17".
                if (((Convert.ToDouble(weight) < 1000.0) & (Convert.ToDouble(weight) > 0.0)))
                {
                    inacbg = "P-8-03";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-8-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-13";
                }
                else
                {
                    inacbg = "P-8-17";
                }
            }
            else if (inacbg.Equals("P-8-10"))
            {
                // "P-8-10" is kept only when dds is exactly "2" or "4"; any other dds value gives
                // "X-0-16".
                if ((!dds.Equals("2") && !dds.Equals("4")))
                {
                    inacbg = "X-0-16";
                }
            }
            else if (inacbg.Equals("P-8-14"))
            {
                // "P-8-14", "P-8-15" and "P-8-16" share the same bands and keep their own code for
                // 2500 or more, or 0 or less.
                if (((Convert.ToDouble(weight) < 1000.0) & (Convert.ToDouble(weight) > 0.0)))
                {
                    inacbg = "P-8-03";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-8-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-13";
                }
                else
                {
                    inacbg = "P-8-14";
                }
            }
            else if (inacbg.Equals("P-8-15"))
            {
                if (((Convert.ToDouble(weight) < 1000.0) & (Convert.ToDouble(weight) > 0.0)))
                {
                    inacbg = "P-8-03";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-8-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-13";
                }
                else
                {
                    inacbg = "P-8-15";
                }
            }
            else if (inacbg.Equals("P-8-16"))
            {
                if (((Convert.ToDouble(weight) < 1000.0) & (Convert.ToDouble(weight) > 0.0)))
                {
                    inacbg = "P-8-03";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-8-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-8-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-8-13";
                }
                else
                {
                    inacbg = "P-8-16";
                }
            }
            else if (inacbg.Equals("P-9-10"))
            {
                // As with "P-8-10", only dds "2" or "4" keeps "P-9-10"; anything else gives
                // "X-0-06".
                if ((!dds.Equals("2") && !dds.Equals("4")))
                {
                    inacbg = "X-0-06";
                }
            }
            else if (inacbg.Equals("P-9-11"))
            {
                // The P-9 branches test above 2499 first. "P-9-11" moves to "P-9-17" there, while
                // "P-9-14" to "P-9-17" keep their own code. Weights of 999 or less give "X-0-17".
                // Example: "P-9-14" with "1800" becomes "P-9-12".
                if (Convert.ToDouble(weight) > 2499.0)
                {
                    inacbg = "P-9-17";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-9-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-9-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-9-13";
                }
                else
                {
                    inacbg = "X-0-17";
                }
            }
            else if (inacbg.Equals("P-9-14"))
            {
                if (Convert.ToDouble(weight) > 2499.0)
                {
                    inacbg = "P-9-14";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-9-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-9-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-9-13";
                }
                else
                {
                    inacbg = "X-0-17";
                }
            }
            else if (inacbg.Equals("P-9-15"))
            {
                if (Convert.ToDouble(weight) > 2499.0)
                {
                    inacbg = "P-9-15";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-9-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-9-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-9-13";
                }
                else
                {
                    inacbg = "X-0-17";
                }
            }
            else if (inacbg.Equals("P-9-16"))
            {
                if (Convert.ToDouble(weight) > 2499.0)
                {
                    inacbg = "P-9-16";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-9-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-9-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-9-13";
                }
                else
                {
                    inacbg = "X-0-17";
                }
            }
            else if (inacbg.Equals("P-9-17"))
            {
                if (Convert.ToDouble(weight) > 2499.0)
                {
                    inacbg = "P-9-17";
                }
                else if (((Convert.ToDouble(weight) > 999.0) & (Convert.ToDouble(weight) < 1500.0)))
                {
                    inacbg = "P-9-11";
                }
                else if (((Convert.ToDouble(weight) > 1499.0) & (Convert.ToDouble(weight) < 2000.0)))
                {
                    inacbg = "P-9-12";
                }
                else if (((Convert.ToDouble(weight) > 1999.0) & (Convert.ToDouble(weight) < 2500.0)))
                {
                    inacbg = "P-9-13";
                }
                else
                {
                    inacbg = "X-0-17";
                }
            }
            // Severity overrides run after all group rules and never change a severity of "0". The
            // "O141" check comes second, so with both "O150" and "O141" present a severity of "1"
            // ends as "2".
            codes = new string[] { "O150", "O151", "O152", "O159" };
            if (IsIn(codes, diags) && (!severity.Equals("0")))
            {
                severity = "3";
            }
            codes = new string[] { "O141" };
            if (IsIn(codes, diags) && (!severity.Equals("0")))
            {
                severity = "2";
            }
            codes = new string[] { "R560", "R570", "R571", "R572", "R578" };
            // Only the first diagnosis is examined, so diags must hold at least one item. An "R"
            // code outside this list sets severity "1", overriding the two rules above.
            if ((diags[0].StartsWith("R") && (!IsIn(codes, diags[0]) && (!severity.Equals("0")))))
            {
                severity = "1";
            }
            // An "X" group always gets "-X" whatever the severity. Example: "X-0-13" with severity
            // "2" gives "X-0-13-X". "0" to "3" become dashed suffixes, and any other value is
            // appended unchanged.
            if (inacbg.StartsWith("X"))
            {
                severity = "-X";
            }
            else if (severity.Equals("1"))
            {
                severity = "-I";
            }
            else if (severity.Equals("2"))
            {
                severity = "-II";
            }
            else if (severity.Equals("3"))
            {
                severity = "-III";
            }
            else if (severity.Equals("0"))
            {
                severity = "-0";
            }
            return (inacbg + severity);
        }
    }
}
