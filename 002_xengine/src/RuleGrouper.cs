/*
 * Decides which of several candidate group codes a claim keeps, by testing each code's rule
 * against the diagnosis and procedure lists held since construction. PruneByRules splits the
 * candidate list and asks Retain about each code. Retain maps a known code to its rule method and
 * reports pass, fail or no rule. Each rule combines exact matches against inline arrays with
 * lookups in database tables named by strings such as alt_14c, reached through the IsIn and
 * CountAtLeast overloads. The first element of diags is treated as the primary entry, and the
 * rest, copied by Secondaries, as secondary ones.
 */
using System;
using System.Collections.Generic;

using MySql.Data.MySqlClient;

namespace xengine
{
    /// <summary>
    /// An instance is tied to one claim's two lists. Every rule reads the same two fields, and
    /// PruneByRules keeps no state between calls apart from the connection field that each lookup
    /// replaces.
    /// </summary>
    public class RuleGrouper
    {
		/// <summary>
		/// Diagnosis codes. Index 0 is read as the primary entry by the rules that call diags[0],
		/// and indexes 1 onward are the secondaries.
		/// </summary>
		private List<string> diags;
		/// <summary>
		/// Procedure codes. Rules only test membership and counts here, so the order of entries has
		/// no effect on any result.
		/// </summary>
		private List<string> procs;

		/// <summary>
		/// Reassigned by every table lookup in IsIn and closed in its finally block, so it never
		/// holds an open connection between lookups.
		/// </summary>
		private MySqlConnection dbConnection2;
		/// <summary>
		/// Connection string read once per instance, when the field initializer runs before the
		/// constructor body. Each lookup builds a fresh MySqlConnection from it.
		/// </summary>
		private string connection = new myglobal().getCon();

		/** @brief Constructor.
		 * 
		 * @param diags A list of diagnostic codes
		 * @param procs A list of procedure codes
		 */
		public RuleGrouper(List<string> diags, List<string> procs)
		{
			// The caller's lists are stored, not copied, so changes the caller makes afterwards
			// are seen by later rule checks. Neither list is checked for null; a null list throws
			// in the first rule that reads it.
			this.diags = diags;
			this.procs = procs;
		}

		/** @brief Filters a comma-separated list of groups by their rules.
		 *
		 *  @param drgs A comma-separated list of group codes
		 *  @return The first group whose rule passes; otherwise the
		 *  groups without a rule, comma-separated
		 */
		public string PruneByRules(string drgs)
		{
			// Entries are split on commas only and not trimmed. A value such as " C-3-11" with a
			// leading space matches no case in Retain and is treated as having no rule.
			char[] delim = { ',' };
			// An empty input splits into one empty entry, which has no rule, so the method returns
			// an empty string.
			string[] s = drgs.Split(delim);
			// Collects entries that have no rule, in input order and with duplicates kept. Entries
			// whose rule fails are dropped from the result.
			List<string> none = new List<string>();
			for (int i = 0; i < s.Length; i++)
			{
				// Entries are tested left to right, and the first passing one is returned at once.
				// Later entries are never evaluated, which also skips their database lookups.
				// Example: for "X-1,C-3-11,A-4-13", where X-1 has no rule and C-3-11 passes, the
				// result is "C-3-11" and A-4-13 is never checked.
				switch (Retain(s[i]))
				{
					case 1:
						return s[i];

					case 0:
						none.Add(s[i]);
						break;
				}
			}

			// Joins the collected entries with commas and no trailing comma. Example: for
			// ["X","Y","Z"], the loop adds "X," and "Y,", then Z is appended, giving "X,Y,Z". When
			// every entry fails its rule, the result is the empty string, the same as for empty
			// input.
			string a = "";
			for (int i = 0; i < none.Count - 1; i++)
			{
				a += none[i];
				a += ",";
			}
			// Guards the read of the last element: with nothing collected, none.Count - 1 would be
			// -1.
			if (none.Count >= 1)
				a += none[none.Count - 1];

			return a;
		}

		/*
		 *  Returns 1 if the group's rule passes,
		 *  -1 if the group's rule fails,
		 *  0 if the group has no rule
		 */
		private int Retain(string drg)
		{
			// Matching is exact and case-sensitive; any code not listed here, lower-case forms
			// included, falls to default. Each listed code turns its rule's boolean into 1 or -1.
			// An exception from a rule, such as a failed lookup, propagates out of PruneByRules.
			switch (drg)
			{
				case "A-4-13":
					return ruleA_4_13() ? 1 : -1;

				case "C-3-11":
					return ruleC_3_11() ? 1 : -1;
				case "C-3-12":
					return ruleC_3_12() ? 1 : -1;
				case "C-3-13":
					return ruleC_3_13() ? 1 : -1;
				case "C-3-14":
					return ruleC_3_14() ? 1 : -1;
				case "C-3-15":
					return ruleC_3_15() ? 1 : -1;
				case "C-3-16":
					return ruleC_3_16() ? 1 : -1;
				case "C-3-17":
					return ruleC_3_17() ? 1 : -1;
				case "C-3-18":
					return ruleC_3_18() ? 1 : -1;
				case "C-3-19":
					return ruleC_3_19() ? 1 : -1;
				case "C-3-20":
					return ruleC_3_20() ? 1 : -1;
				case "C-3-21":
					return ruleC_3_21() ? 1 : -1;
				case "C-3-22":
					return ruleC_3_22() ? 1 : -1;
				case "C-3-23":
					return ruleC_3_23() ? 1 : -1;

				case "F-5-10":
					return ruleF_5_10() ? 1 : -1;
				case "F-5-11":
					return ruleF_5_11() ? 1 : -1;
				case "F-5-12":
					return ruleF_5_12() ? 1 : -1;

				case "I-1-02":
					return ruleI_1_02() ? 1 : -1;
				case "I-1-05":
					return ruleI_1_05() ? 1 : -1;
				case "I-1-11":
					return ruleI_1_11() ? 1 : -1;
				case "I-1-30":
					return ruleI_1_30() ? 1 : -1;
				case "I-1-14":
					return ruleI_1_14() ? 1 : -1;
					
				case "J-1-01":
					return ruleJ_1_01() ? 1 : -1;

				case "L-1-20":
					return ruleL_1_20() ? 1 : -1;
				case "L-2-21":
					return ruleL_2_21() ? 1 : -1;
				case "L-2-22":
					return ruleL_2_22() ? 1 : -1;

				case "M-1-01":
					return ruleM_1_01() ? 1 : -1;
				case "M-1-04":
					return ruleM_1_04() ? 1 : -1;

				case "O-6-10":
					return ruleO_6_10() ? 1 : -1;
				case "O-6-11":
					return ruleO_6_11() ? 1 : -1;
				case "O-6-12":
					return ruleO_6_12() ? 1 : -1;
				case "O-6-13":
					return ruleO_6_13() ? 1 : -1;

				case "O-7-10":
					return ruleO_7_10() ? 1 : -1;
				case "O-7-11":
					return ruleO_7_11() ? 1 : -1;
				case "O-7-12":
					return ruleO_7_12() ? 1 : -1;
				case "O-7-13":
					return ruleO_7_13() ? 1 : -1;

				case "Q-5-13":
					return ruleQ_5_13() ? 1 : -1;
				case "Q-5-14":
					return ruleQ_5_14() ? 1 : -1;
				case "Q-5-15":
					return ruleQ_5_15() ? 1 : -1;
				case "Q-5-16":
					return ruleQ_5_16() ? 1 : -1;
				case "Q-5-17":
					return ruleQ_5_17() ? 1 : -1;
				case "Q-5-19":
					return ruleQ_5_19() ? 1 : -1;

				case "W-1-11":
					return ruleW_1_11() ? 1 : -1;

				// Codes without a rule are kept in PruneByRules' fallback result rather than
				// dropped.
				default:
					return 0;
			}
		}

		/** DRGS */

		private bool ruleA_4_13()
		{
			// Only secondaries are searched, so A90 or A91 as the primary does not count. A claim
			// with a single diagnosis always fails.
			string[] a = { "A90", "A91" };

			return CountAtLeast(Secondaries(diags), a, 1);
		}

		private bool ruleJ_1_01()
		{
			// Any one of these three procedures is enough alongside 9672.
			string[] b = { "311", "3121", "3129" };

			// Needs at least two diagnoses, whatever their values, plus procedure 9672 and one
			// code from b.
			return diags.Count >= 2 &&
				   IsIn("9672", procs) &&
				   CountAtLeast(procs, b, 1);
		}

		private bool ruleI_1_30()
		{
			// Matching any one of these procedures passes; diagnoses are not consulted.
			string[] a =
			{
				"0053", "0054", "3780", "3781", "3782",
				"3783", "3785", "3786", "3787", "3796", "3798"
			};

			return CountAtLeast(procs, a, 1);
		}

		private bool ruleI_1_14()
		{
			// Companion procedures for the 3770, 3771, 3773, 3774 and 3776 branches.
			string[] a = { "3780", "3781", "3782", "3785", "3786", "3787" };
			// Companions accepted only for 3772.
			string[] b = { "3780", "3783" };

			// 0050 passes alone; each other anchor code needs a companion from its array. Example:
			// procs ["3772","3783"] fails the five a-branches because no anchor is present, then
			// passes on the 3772 branch.
			return (IsIn("3770", procs) && CountAtLeast(procs, a, 1)) ||
				   (IsIn("3771", procs) && CountAtLeast(procs, a, 1)) ||
				   (IsIn("3773", procs) && CountAtLeast(procs, a, 1)) ||
				   (IsIn("3774", procs) && CountAtLeast(procs, a, 1)) ||
				   (IsIn("3776", procs) && CountAtLeast(procs, a, 1)) ||
				   (IsIn("3772", procs) && CountAtLeast(procs, b, 1)) ||
				   IsIn("0050", procs);
		}

		private bool ruleW_1_11()
		{
			// Any one listed procedure passes; diagnoses are not consulted.
			string[] a = { "6695", "6821", "6822", "6902", "6909", "6952", "6999", "719" };

			return CountAtLeast(procs, a, 1);
		}

		private bool ruleO_6_10()
		{
			string[] a = { "O820", "O821", "O822", "O828", "O829", "O842" };
			string[] b = { "740", "741", "742", "744", "7499" };

			// Any diagnosis position can match a, primary included, and any procedure can match b.
			return CountAtLeast(diags, a, 1) && CountAtLeast(procs, b, 1);
		}

		private bool ruleO_6_11()
		{
			// Procedures required once either diagnosis branch below has passed.
			string[] a = { "6621", "6622", "6629", "6631", "6632", "6639", "664",
						 "6651", "6652", "6663", "6669", "6692", "6697",
						 "6902", "6909", "6952" };

			// A string second argument selects the IsIn and CountAtLeast overloads that run a
			// query against the table of that name, one query per code checked. The count guard
			// protects the first branch, but the alt_14a branch reads diags[0] on its own, so an
			// empty diags list throws ArgumentOutOfRangeException there. Procedures are scanned
			// only after a diagnosis branch passes.
			return ((diags.Count >= 2 &&
					 IsIn(diags[0], "alt_14b") &&
					 CountAtLeast(Secondaries(diags), "alt_14c", 1)) ||
					IsIn(diags[0], "alt_14a"))
				   &&
				   CountAtLeast(procs, a, 1);
		}

		private bool ruleO_6_12()
		{
			// Primary in alt_14d, a secondary in alt_14c and a procedure in alt_p14. All three
			// checks are database lookups, run in that order and stopped at the first false.
			return diags.Count >= 2 &&
				   IsIn(diags[0], "alt_14d") &&
				   CountAtLeast(Secondaries(diags), "alt_14c", 1) &&
				   CountAtLeast(procs, "alt_p14", 1);
		}

		private bool ruleO_6_13()
		{
			// Matched against secondaries only, in the return below.
			string[] a = { "Z370", "Z371", "Z372", "Z373", "Z374", "Z375",
						 "Z376", "Z377", "Z379" };

			// The alt_14a check scans every diagnosis, primary included. Example: for diags [P,
			// Z371], where P is in alt_14a, the rule passes. For [Z371, P], the alt_14a check
			// still passes, but the only secondary is P, which is not in a, so the rule fails.
			return diags.Count >= 2 &&
				   CountAtLeast(diags, "alt_14a", 1) &&
				   CountAtLeast(Secondaries(diags), a, 1);
		}

		private bool ruleO_7_10()
		{
			string[] a = { "O820", "O821", "O822", "O828", "O829", "O842" };
			string[] b = { "740", "741", "742", "744", "7499" };

			// Same checks as ruleO_6_10: any diagnosis in a and any procedure in b.
			return CountAtLeast(diags, a, 1) && CountAtLeast(procs, b, 1);
		}

		private bool ruleO_7_11()
		{
			string[] a = { "6621", "6622", "6629", "6631", "6632", "6639", "664",
						 "6651", "6652", "6663", "6669", "6692", "6697",
						 "6902", "6909", "6952" };

			// Same shape as ruleO_6_11: an alt_14b primary with an alt_14c secondary, or an
			// alt_14a primary, then a procedure from a.
			return ((diags.Count >= 2 &&
					 IsIn(diags[0], "alt_14b") &&
					 CountAtLeast(Secondaries(diags), "alt_14c", 1)) ||
					IsIn(diags[0], "alt_14a"))
				   &&
				   CountAtLeast(procs, a, 1);
		}

		private bool ruleO_7_12()
		{
			// Same three lookups as ruleO_6_12, stopped at the first false.
			return diags.Count >= 2 &&
				   IsIn(diags[0], "alt_14d") &&
				   CountAtLeast(Secondaries(diags), "alt_14c", 1) &&
				   CountAtLeast(procs, "alt_p14", 1);
		}

		private bool ruleO_7_13()
		{
			string[] a = { "Z370", "Z371", "Z372", "Z373", "Z374", "Z375", "Z376",
						   "Z377", "Z379" };

			// As in ruleO_6_13, alt_14a may match at any position, while the Z37 codes must be
			// secondaries.
			return diags.Count >= 2 &&
				   CountAtLeast(diags, "alt_14a", 1) &&
				   CountAtLeast(Secondaries(diags), a, 1);
		}

		private bool ruleI_1_02()
		{
			string[] a = { "3510", "3511", "3512", "3513", "3514", "3520",
						 "3521", "3522", "3523", "3524", "3525",
						 "3526", "3527", "3528" };
			string[] b = { "3721", "3722", "3723", "3726", "3728", "8852",
						 "8853", "8854", "8855", "8856", "8857",
						 "8858" };

			// One procedure from each array is needed. The arrays share no code, so two different
			// procedures must be present.
			return CountAtLeast(procs, a, 1) && CountAtLeast(procs, b, 1);
		}

		/** @brief Returns true if the claim passes rule I-1-05.
		 */
		private bool ruleI_1_05()
		{
			string[] a = { "3610", "3611", "3612", "3613", "3614", "3615",
						 "3616", "3617", "3618", "3619" };
			string[] b = { "3596", "0066", "3602", "3605", "3721", "3722",
						 "3723", "3728", "8852", "8853", "8854", "8855"
						 , "8856", "8857", "8858" };

			// One procedure from a and one from b, at any positions in procs; no code appears in
			// both arrays.
			return CountAtLeast(procs, a, 1) && CountAtLeast(procs, b, 1);
		}

		/** @brief Returns true if the claim passes rule I-1-11.
		 */
		private bool ruleI_1_11()
		{
			string[] a = { "0051", "3752", "3753", "3754",
						 "3762", "3763", "3765", "3766", "3767", "3794",
						 "3965" };

			// Both codes of a pair must be present, or any single code from a. Example: procs
			// ["3795","3798"] completes neither pair and contains nothing from a, so the rule
			// fails.
			return ((IsIn("3795", procs) && IsIn("3796", procs)) ||
					(IsIn("3797", procs) && IsIn("3798", procs))) ||
				   CountAtLeast(procs, a, 1);
		}

		/** @brief Returns true if the claim passes rule M-1-01.
		 */
		private bool ruleM_1_01()
		{
			string[] a = { "8151", "8152", "8153", "8154", "8155", "8156",
						 "8162", "8163", "8164" };

			// Needs two matching entries, counted per entry, so the same code listed twice also
			// passes. Example: for ["8151","8152"], j reaches 2 at the second entry and the method
			// returns true; ["8151"] ends with j = 1 and fails.
			return CountAtLeast(procs, a, 2);
		}

		/** @brief Returns true if the claim passes rule M-1-04.
		 */
		private bool ruleM_1_04()
		{
			string[] a = { "8151", "8152", "8153", "8154", "8155", "8156",
						 "8162", "8163", "8164", "8165", "8166", "8426",
						 "8427", "8428" };

			// Matching any single procedure from this wider list passes.
			return CountAtLeast(procs, a, 1);
		}

		/** @brief Returns true if the claim passes rule L-1-20.
		 */
		private bool ruleL_1_20()
		{
			string[] a = { "8582", "8583", "8584", "8585", "8660", "8661", "8662",
						 "8663", "8665", "8666", "8667", "8668", "8669", "8670",
						 "8671", "8672", "8673", "8674", "8675", "8691", "8693" };

			// Together the branches accept an alt_9a match at any diagnosis position, trying the
			// primary first. diags[0] is read before any count check, so an empty diags list
			// throws. When the primary matches but no procedure does, the second branch runs the
			// secondary lookups before failing on procs again.
			return (IsIn(diags[0], "alt_9a") && CountAtLeast(procs, a, 1)) ||
					(CountAtLeast(Secondaries(diags),
					"alt_9a", 1) && CountAtLeast(procs, a, 1));
		}

		/** @brief Returns true if the claim passes rule L-2-21.
		 */
		private bool ruleL_2_21()
		{
			string[] a = { "8582", "8583", "8584", "8585", "8661", "8662",
						 "8663", "8670", "8671", "8672", "8673", "8674" };

			// Same diagnosis test as ruleL_1_20, with a narrower procedure array.
			return (IsIn(diags[0], "alt_9a") && CountAtLeast(procs, a, 1)) ||
					(CountAtLeast(Secondaries(diags),
					 "alt_9a", 1) && CountAtLeast(procs, a, 1));
		}

		/** @brief Returns true if the claim passes rule L-2-22.
		 */
		private bool ruleL_2_22()
		{
			string[] a = { "8660", "8662", "8665", "8667", "8669",
						 "8672", "8675", "8691", "8693" };

			// Same diagnosis test as ruleL_1_20, with this procedure array.
			return (IsIn(diags[0], "alt_9a") && CountAtLeast(procs, a, 1)) ||
					(CountAtLeast(Secondaries(diags),
					 "alt_9a", 1) && CountAtLeast(procs, a, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-11.
		 */
		private bool ruleC_3_11()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// First branch: at least two diagnoses, a Z511 or Z512 primary, and a secondary found
			// in alt_17a. Second branch: any diagnosis in alt_17a plus a procedure from b. Rules
			// C-3-12 to C-3-22 repeat this shape, each with its own alt_17 table.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17a", 1)) ||
				   (CountAtLeast(diags, "alt_17a", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-12.
		 */
		private bool ruleC_3_12()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17b.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17b", 1)) ||
				   (CountAtLeast(diags, "alt_17b", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-13.
		 */
		private bool ruleC_3_13()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17c.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17c", 1)) ||
				   (CountAtLeast(diags, "alt_17c", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-14.
		 */
		private bool ruleC_3_14()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17d.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17d", 1)) ||
				   (CountAtLeast(diags, "alt_17d", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-15.
		 */
		private bool ruleC_3_15()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17e.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17e", 1)) ||
				   (CountAtLeast(diags, "alt_17e", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-16.
		 */
		private bool ruleC_3_16()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17f.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17f", 1)) ||
				   (CountAtLeast(diags, "alt_17f", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-17.
		 */
		private bool ruleC_3_17()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17g.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17g", 1)) ||
				   (CountAtLeast(diags, "alt_17g", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-18.
		 */
		private bool ruleC_3_18()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17h.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17h", 1)) ||
				   (CountAtLeast(diags, "alt_17h", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-19.
		 */
		private bool ruleC_3_19()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17i.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17i", 1)) ||
				   (CountAtLeast(diags, "alt_17i", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-20.
		 */
		private bool ruleC_3_20()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17j.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17j", 1)) ||
				   (CountAtLeast(diags, "alt_17j", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-21.
		 */
		private bool ruleC_3_21()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17k.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17k", 1)) ||
				   (CountAtLeast(diags, "alt_17k", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-22.
		 */
		private bool ruleC_3_22()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// Same shape as ruleC_3_11, using table alt_17l.
			return (diags.Count >= 2 &&
					IsIn(diags[0], a) &&
					CountAtLeast(Secondaries(diags), "alt_17l", 1)) ||
				   (CountAtLeast(diags, "alt_17l", 1) && CountAtLeast(procs, b, 1));
		}

		/** @brief Returns true if the claim passes rule C-3-23.
		 */
		private bool ruleC_3_23()
		{
			string[] a = { "Z511", "Z512" };
			string[] b = { "0010", "0015", "9925", "9928" };

			// No table lookup here: a Z511 or Z512 primary passes alone, as does any procedure
			// from b. diags[0] is read first, so an empty diags list throws before procs is
			// checked.
			return IsIn(diags[0], a) ||
				   CountAtLeast(procs, b, 1);
		}

		/** @brief Returns true if the claim passes rule F-5-10.
		 */
		private bool ruleF_5_10()
		{
			string[] b = { "9401", "9402", "9403", "9408", "9409",
						 "9411", "9412", "9413", "9419", "9421",
						 "9422", "9423", "9425", "9429", "9431",
						 "9432", "9433", "9434", "9435", "9436",
						 "9437", "9438", "9439", "9441", "9442",
						 "9443", "9444", "9445", "9446", "9449" };

			// The primary must be in alt_19a, and procs must hold two entries from b. The database
			// lookup runs first, and the procedure count is skipped when it fails.
			return IsIn(diags[0], "alt_19a") &&
				   CountAtLeast(procs, b, 2);
		}

		/** @brief Returns true if the claim passes rule F-5-11.
		 */
		private bool ruleF_5_11()
		{
			string[] b = { "9441", "9442", "9444" };

			// Any diagnosis position may match alt_19a here, unlike F-5-10 and F-5-12, which test
			// the primary only.
			return CountAtLeast(diags, "alt_19a", 1) &&
				   CountAtLeast(procs, b, 1);
		}

		/** @brief Returns true if the claim passes rule F-5-12.
		 */
		private bool ruleF_5_12()
		{
			string[] b = { "9401", "9402", "9403", "9408", "9409", "9411",
						 "9412", "9413", "9419" };

			// A primary in alt_19a plus one procedure from b.
			return IsIn(diags[0], "alt_19a") &&
				   CountAtLeast(procs, b, 1);
		}

		/** @brief Returns true if the claim passes rule Q-5-13.
		 *
		 * The principal diagnosis must be in the first list, or in one
		 * of the other lists together with a matching procedure.
		 */
		private bool ruleQ_5_13()
		{
			string[] a = { "Z000", "Z004", "Z005", "Z006", "Z008", "Z004", "Z020",
						 "Z021", "Z022", "Z023", "Z024", "Z025", "Z026", "Z027", "Z028",
						 "Z029", "Z040", "Z046", "Z100", "Z101", "Z102", "Z103", "Z108" };

			string[] b = { "Z010", "Z011", "Z012", "Z013", "Z014", "Z017", "Z018",
						 "Z019", "Z280", "Z281", "Z282", "Z288", "Z289", "Z320", "Z530",
						 "Z531", "Z532", "Z538", "Z539", "Z700", "Z701", "Z702", "Z703",
						 "Z708", "Z709", "Z710", "Z711", "Z712", "Z713", "Z714", "Z715",
						 "Z716", "Z717", "Z718", "Z719", "Z750", "Z751", "Z752", "Z753",
						 "Z754", "Z758", "Z759", "Z760", "Z763", "Z764", "Z765", "Z768",
						 "Z769" };

			string[] c = { "Z016", "Z110", "Z111", "Z112", "Z113", "Z114", "Z115", "Z116",
						 "Z118", "Z119", "Z120", "Z121", "Z122", "Z123", "Z124", "Z125", "Z126",
						 "Z128", "Z129", "Z130", "Z131", "Z132", "Z133", "Z134", "Z135", "Z136",
						 "Z137", "Z138", "Z139", "Z200", "Z201", "Z202", "Z203", "Z204", "Z205",
						 "Z206", "Z207", "Z208", "Z207", "Z208", "Z209", "Z220", "Z221", "Z222",
						 "Z223", "Z224", "Z225", "Z226", "Z228", "Z229", "Z230", "Z231", "Z232",
						 "Z333", "Z324", "Z235", "Z236", "Z237", "Z238", "Z240", "Z241", "Z242",
						 "Z243", "Z244", "Z245", "Z246", "Z250", "Z251", "Z258", "Z260", "Z268",
						 "Z269", "Z270", "Z271", "Z272", "Z273", "Z274", "Z278", "Z279", "Z291",
						 "Z292", "Z298", "Z299", "Z363", "Z364", "Z365", "Z368", "Z369", "Z516",
						 "Z580", "Z581", "Z582", "Z583", "Z584", "Z585", "Z586", "Z588", "Z589",
						 "Z590", "Z591", "Z592", "Z593", "Z594", "Z595", "Z596", "Z597", "Z588",
						 "Z599", "Z602", "Z742", "Z748", "Z743", "Z749", "Z755" };

			// The single procedure required by the b and c branches.
			string[] d = { "897" };

			// A primary in a passes with no procedure check. Primaries in b or c also need 897,
			// and the procedure list is scanned once per branch reached.
			return IsIn(diags[0], a)
					||
					(IsIn(diags[0], b) &&
					CountAtLeast(procs, d, 1))
					||
					(IsIn(diags[0], c) &&
					CountAtLeast(procs, d, 1));
		}

		/** @brief Returns true if the claim passes rule Q-5-14.
		 *
		 * The principal diagnosis must be in one of the lists and
		 * a matching procedure must be present.
		 */
		private bool ruleQ_5_14()
		{
			string[] a = { "Z010", "Z011", "Z012", "Z013", "Z014", "Z017",
						"Z018", "Z019", "Z280", "Z281", "Z282", "Z288", "Z289", "Z320",
						"Z530", "Z531", "Z532", "Z538", "Z539", "Z700", "Z701", "Z702",
						"Z703", "Z708", "Z709", "Z710", "Z711", "Z712", "Z713", "Z714",
						"Z715", "Z716", "Z717", "Z718", "Z719", "Z750", "Z751", "Z752",
						"Z753", "Z754", "Z758", "Z759", "Z760", "Z763", "Z764", "Z765",
						"Z768", "Z769"};

			string[] b = { "Z016", "Z110", "Z111", "Z112", "Z113", "Z114", "Z115", "Z116",
						 "Z118", "Z119", "Z120", "Z121", "Z122", "Z123", "Z124", "Z125", "Z126",
						 "Z128", "Z129", "Z130", "Z131", "Z132", "Z133", "Z134", "Z135", "Z136",
						 "Z137", "Z138", "Z139", "Z200", "Z201", "Z202", "Z203", "Z204", "Z205",
						 "Z206", "Z207", "Z208", "Z207", "Z208", "Z209", "Z220", "Z221", "Z222",
						 "Z223", "Z224", "Z225", "Z226", "Z228", "Z229", "Z230", "Z231", "Z232",
						 "Z333", "Z324", "Z235", "Z236", "Z237", "Z238", "Z240", "Z241", "Z242",
						 "Z243", "Z244", "Z245", "Z246", "Z250", "Z251", "Z258", "Z260", "Z268",
						 "Z269", "Z270", "Z271", "Z272", "Z273", "Z274", "Z278", "Z279", "Z291",
						 "Z292", "Z298", "Z299", "Z363", "Z364", "Z365", "Z368", "Z369", "Z516",
						 "Z580", "Z581", "Z582", "Z583", "Z584", "Z585", "Z586", "Z588", "Z589",
						 "Z590", "Z591", "Z592", "Z593", "Z594", "Z595", "Z596", "Z597", "Z588",
						 "Z599", "Z602", "Z742", "Z748", "Z743", "Z749", "Z755" };

			string[] c = { "8709", "8711", "8712", "8716", "8717", "8723", "8724",
						 "8729", "8739", "8743", "8744", "8749", "8765", "8769", "8779",
						 "8781", "8785", "8795", "8799", "8809", "8816", "8819", "8821",
						 "8822", "8823", "8824", "8825", "8826", "8827", "8828", "8829",
						 "8833", "8835", "8837", "8839" };

			// The branches differ only in which primary array they test. Both need one procedure
			// from c, so c is scanned at most twice.
			return (IsIn(diags[0], b) &&
					CountAtLeast(procs, c, 1))
					||
					(IsIn(diags[0], a) &&
					CountAtLeast(procs, c, 1));
		}

		/** @brief Returns true if the claim passes rule Q-5-15.
		 *
		 * The principal diagnosis must be in one of the lists and
		 * a matching procedure must be present.
		 */
		private bool ruleQ_5_15()
		{
			string[] a = { "Z010", "Z011", "Z012", "Z013", "Z014", "Z017",
							"Z018", "Z019", "Z280", "Z281", "Z282", "Z288", "Z289", "Z320",
							"Z530", "Z531", "Z532", "Z538", "Z539", "Z700", "Z701", "Z702",
							"Z703", "Z708", "Z709", "Z710", "Z711", "Z712", "Z713", "Z714",
							"Z715", "Z716", "Z717", "Z718", "Z719", "Z750", "Z751", "Z752",
							"Z753", "Z754", "Z758", "Z759", "Z760", "Z763", "Z764", "Z765",
							"Z768", "Z769"};

			string[] b = { "Z016", "Z110", "Z111", "Z112", "Z113", "Z114", "Z115", "Z116",
						 "Z118", "Z119", "Z120", "Z121", "Z122", "Z123", "Z124", "Z125", "Z126",
						 "Z128", "Z129", "Z130", "Z131", "Z132", "Z133", "Z134", "Z135", "Z136",
						 "Z137", "Z138", "Z139", "Z200", "Z201", "Z202", "Z203", "Z204", "Z205",
						 "Z206", "Z207", "Z208", "Z207", "Z208", "Z209", "Z220", "Z221", "Z222",
						 "Z223", "Z224", "Z225", "Z226", "Z228", "Z229", "Z230", "Z231", "Z232",
						 "Z333", "Z324", "Z235", "Z236", "Z237", "Z238", "Z240", "Z241", "Z242",
						 "Z243", "Z244", "Z245", "Z246", "Z250", "Z251", "Z258", "Z260", "Z268",
						 "Z269", "Z270", "Z271", "Z272", "Z273", "Z274", "Z278", "Z279", "Z291",
						 "Z292", "Z298", "Z299", "Z363", "Z364", "Z365", "Z368", "Z369", "Z516",
						 "Z580", "Z581", "Z582", "Z583", "Z584", "Z585", "Z586", "Z588", "Z589",
						 "Z590", "Z591", "Z592", "Z593", "Z594", "Z595", "Z596", "Z597", "Z588",
						 "Z599", "Z602", "Z742", "Z748", "Z743", "Z749", "Z755" };

			string[] c = { "8951", "2952" };

			// Same structure as ruleQ_5_14, with the two-code procedure array c.
			return (IsIn(diags[0], b) &&
					CountAtLeast(procs, c, 1))
					||
					(IsIn(diags[0], a) &&
					CountAtLeast(procs, c, 1));
		}

		/** @brief Returns true if the claim passes rule Q-5-16.
		 *
		 * The principal diagnosis must be in one of the lists and
		 * a matching procedure must be present.
		 */
		private bool ruleQ_5_16()
		{
			string[] a = { "Z010", "Z011", "Z012", "Z013", "Z014", "Z017",
							"Z018", "Z019", "Z280", "Z281", "Z282", "Z288", "Z289", "Z320",
							"Z530", "Z531", "Z532", "Z538", "Z539", "Z700", "Z701", "Z702",
							"Z703", "Z708", "Z709", "Z710", "Z711", "Z712", "Z713", "Z714",
							"Z715", "Z716", "Z717", "Z718", "Z719", "Z750", "Z751", "Z752",
							"Z753", "Z754", "Z758", "Z759", "Z760", "Z763", "Z764", "Z765",
							"Z768", "Z769"};

			string[] b = { "Z016", "Z110", "Z111", "Z112", "Z113", "Z114", "Z115", "Z116",
						 "Z118", "Z119", "Z120", "Z121", "Z122", "Z123", "Z124", "Z125", "Z126",
						 "Z128", "Z129", "Z130", "Z131", "Z132", "Z133", "Z134", "Z135", "Z136",
						 "Z137", "Z138", "Z139", "Z200", "Z201", "Z202", "Z203", "Z204", "Z205",
						 "Z206", "Z207", "Z208", "Z207", "Z208", "Z209", "Z220", "Z221", "Z222",
						 "Z223", "Z224", "Z225", "Z226", "Z228", "Z229", "Z230", "Z231", "Z232",
						 "Z333", "Z324", "Z235", "Z236", "Z237", "Z238", "Z240", "Z241", "Z242",
						 "Z243", "Z244", "Z245", "Z246", "Z250", "Z251", "Z258", "Z260", "Z268",
						 "Z269", "Z270", "Z271", "Z272", "Z273", "Z274", "Z278", "Z279", "Z291",
						 "Z292", "Z298", "Z299", "Z363", "Z364", "Z365", "Z368", "Z369", "Z516",
						 "Z580", "Z581", "Z582", "Z583", "Z584", "Z585", "Z586", "Z588", "Z589",
						 "Z590", "Z591", "Z592", "Z593", "Z594", "Z595", "Z596", "Z597", "Z588",
						 "Z599", "Z602", "Z742", "Z748", "Z743", "Z749", "Z755" };

			string[] c = { "9912", "9913", "9931", "9932", "9933", "9934", "9935",
						 "9936", "9937", "9938", "9939", "9941", "9942", "9943", "9944", "9945",
						 "9946", "9947", "9948", "9951", "9952", "9953", "9954", "9955", "9956",
						 "9957", "9958", "9959" };

			// Same structure as ruleQ_5_14, with this procedure array.
			return (IsIn(diags[0], b) &&
					CountAtLeast(procs, c, 1))
					||
					(IsIn(diags[0], a) &&
					CountAtLeast(procs, c, 1));
		}

		/** @brief Returns true if the claim passes rule Q-5-17.
		 *
		 * The principal diagnosis must be in one of the lists and
		 * a matching procedure must be present.
		 */
		private bool ruleQ_5_17()
		{
			string[] a = { "Z010", "Z011", "Z012", "Z013", "Z014", "Z017",
							"Z018", "Z019", "Z280", "Z281", "Z282", "Z288", "Z289", "Z320",
							"Z530", "Z531", "Z532", "Z538", "Z539", "Z700", "Z701", "Z702",
							"Z703", "Z708", "Z709", "Z710", "Z711", "Z712", "Z713", "Z714",
							"Z715", "Z716", "Z717", "Z718", "Z719", "Z750", "Z751", "Z752",
							"Z753", "Z754", "Z758", "Z759", "Z760", "Z763", "Z764", "Z765",
							"Z768", "Z769"};

			string[] b = { "Z016", "Z110", "Z111", "Z112", "Z113", "Z114", "Z115", "Z116",
						 "Z118", "Z119", "Z120", "Z121", "Z122", "Z123", "Z124", "Z125", "Z126",
						 "Z128", "Z129", "Z130", "Z131", "Z132", "Z133", "Z134", "Z135", "Z136",
						 "Z137", "Z138", "Z139", "Z200", "Z201", "Z202", "Z203", "Z204", "Z205",
						 "Z206", "Z207", "Z208", "Z207", "Z208", "Z209", "Z220", "Z221", "Z222",
						 "Z223", "Z224", "Z225", "Z226", "Z228", "Z229", "Z230", "Z231", "Z232",
						 "Z333", "Z324", "Z235", "Z236", "Z237", "Z238", "Z240", "Z241", "Z242",
						 "Z243", "Z244", "Z245", "Z246", "Z250", "Z251", "Z258", "Z260", "Z268",
						 "Z269", "Z270", "Z271", "Z272", "Z273", "Z274", "Z278", "Z279", "Z291",
						 "Z292", "Z298", "Z299", "Z363", "Z364", "Z365", "Z368", "Z369", "Z516",
						 "Z580", "Z581", "Z582", "Z583", "Z584", "Z585", "Z586", "Z588", "Z589",
						 "Z590", "Z591", "Z592", "Z593", "Z594", "Z595", "Z596", "Z597", "Z588",
						 "Z599", "Z602", "Z742", "Z748", "Z743", "Z749", "Z755" };

			string[] c = { "0011", "0013", "0014", "8452", "966", "9911", "9914", "9915",
						 "9916", "9917", "9918", "9919", "9920", "9921", "9922", "9923", "9924",
						 "9926", "9929" };

			// Same structure as ruleQ_5_14, with this procedure array.
			return (IsIn(diags[0], b) &&
					CountAtLeast(procs, c, 1))
					||
					(IsIn(diags[0], a) &&
					CountAtLeast(procs, c, 1));
		}

		private bool ruleQ_5_19()
		{
			string[] a = { "Z016", "Z110", "Z111", "Z112", "Z113", "Z114", "Z115", "Z116",
						 "Z118", "Z119", "Z120", "Z121", "Z122", "Z123", "Z124", "Z125", "Z126",
						 "Z128", "Z129", "Z130", "Z131", "Z132", "Z133", "Z134", "Z135", "Z136",
						 "Z137", "Z138", "Z139", "Z200", "Z201", "Z202", "Z203", "Z204", "Z205",
						 "Z206", "Z207", "Z208", "Z207", "Z208", "Z209", "Z220", "Z221", "Z222",
						 "Z223", "Z224", "Z225", "Z226", "Z228", "Z229", "Z230", "Z231", "Z232",
						 "Z333", "Z324", "Z235", "Z236", "Z237", "Z238", "Z240", "Z241", "Z242",
						 "Z243", "Z244", "Z245", "Z246", "Z250", "Z251", "Z258", "Z260", "Z268",
						 "Z269", "Z270", "Z271", "Z272", "Z273", "Z274", "Z278", "Z279", "Z291",
						 "Z292", "Z298", "Z299", "Z363", "Z364", "Z365", "Z368", "Z369", "Z516",
						 "Z580", "Z581", "Z582", "Z583", "Z584", "Z585", "Z586", "Z588", "Z589",
						 "Z590", "Z591", "Z592", "Z593", "Z594", "Z595", "Z596", "Z597", "Z588",
						 "Z599", "Z602", "Z742", "Z748", "Z743", "Z749", "Z755" };

			// Passes on the primary alone; procedures and secondaries are not consulted, and an
			// empty diags list throws.
			return IsIn(diags[0], a);
		}

		/// <summary>
		/// Linear scan with ==, which for strings is an exact, case-sensitive comparison. A null s
		/// matches only a null entry.
		/// </summary>
		private static bool IsIn(string s, List<string> ss)
		{
			for (int i = 0; i <= ss.Count - 1; i++)
			{
				if (s == ss[i])
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Same scan over an array, returning at the first equal entry. An empty array always gives
		/// false.
		/// </summary>
		private static bool IsIn(string s, string[] ss)
		{
			for (int i = 0; i <= ss.Length - 1; i++)
			{
				if (s == ss[i])
				{
					return true;
				}
			}

			return false;
		}

		private bool IsIn(string s, string table)
		{
			MySqlDataReader rdr = null;

			bool retval = false;

			try
			{
				dbConnection2 = new MySqlConnection(connection);
				dbConnection2.Open();

				string lp_sql3 = "SELECT Code FROM " + table + " WHERE Code=@code";
				MySqlCommand cmd3 = new MySqlCommand(lp_sql3, dbConnection2);
				cmd3.Parameters.AddWithValue("@code", s);
				rdr = cmd3.ExecuteReader();
				// HasRows is read without calling Read, so only the presence of a row matters, not
				// its contents.
				if (rdr.HasRows)
				{
					retval = true;
				}
			}

			catch (Exception)
			{
				// A lookup that cannot be made is no failed rule: the error goes to the caller.
				throw;
			}

			finally
			{
				// Runs on success and on rethrow, closing the reader before its connection. If
				// Open throws, rdr is still null and only the connection is closed.
				if (rdr != null)
					rdr.Close();
				if (dbConnection2 != null)
					dbConnection2.Close();
			}

			return retval;
		}

		/// <summary>
		/// Copies entries from index 1 onward, so a list of zero or one entries gives an empty
		/// list. The input list is left unchanged.
		/// </summary>
		private static List<string> Secondaries(List<string> ls)
		{
			List<string> l = new List<string>();

			for (int i = 1; i <= ls.Count - 1; i++)
			{
				l.Add(ls[i]);
			}

			return l;
		}

		/** @brief Returns true if at least count elements of ls
		 * are found in ss, otherwise false.
		 *
		 * @param ls A list of codes
		 * @param ss The codes to look for
		 * @param count An inclusive lower bound
		 */
		private static bool CountAtLeast(List<string> ls, string[] ss, int count)
		{
			// j counts matching entries of ls, not distinct codes. The loop returns as soon as
			// count is reached. With count 0 or less, the final check returns true even for an
			// empty ls.
			int j = 0;
			for (int i = 0; i <= ls.Count - 1; i++)
			{
				if (IsIn(ls[i], ss))
				{
					j++;
					if (j >= count) return true;
				}
			}

			return j >= count;
		}

		/// <summary>
		/// Same counting as the array overload, but each entry costs a database query through
		/// IsIn(s, table). Returning at count saves the rest: with count 1 and ls ["A","B","C"],
		/// where A is found, only one query runs. A failed query propagates out of the rule.
		/// </summary>
		private bool CountAtLeast(List<string> ls, string table, int count)
		{
			int j = 0;
			for (int i = 0; i <= ls.Count - 1; i++)
			{
				if (IsIn(ls[i], table))
				{
					j++;
					if (j >= count) return true;
				}
			}

			return j >= count;
		}
	}
}
