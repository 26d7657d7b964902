/*
 * Checks DrgGrouper.GetDRG and RuleGrouper.PruneByRules on rows that each test seeds into the alt_
 * tables. A result is a group from the Inpatient or Outpatient column of alt_diagnoses or
 * alt_procedures with a severity suffix, or an X-0 code when grouping is refused. The cases cover
 * how secondaries raise severity, how alt_exclusions cancel that, how procedures and
 * alt_hierarchy1 choose the group, and that grouping leaves no connection open.
 */
using System.Collections.Generic;
using MySql.Data.MySqlClient;
using Xunit;

namespace xengine.Tests
{
    public class DrgGrouperTests
    {
        /// <summary>
        /// Passes the three remaining flags as false and discards the message GetDRG fills.
        /// </summary>
        private static string Group(string[] diags, string[] procs, bool isInpatient = true, bool isNewborn = false)
        {
            string message = "";
            return new DrgGrouper().GetDRG(new List<string>(diags), new List<string>(procs), isInpatient, isNewborn,
                false, false, false, ref message);
        }

        [Fact]
        public void ASecondaryDiagnosisRaisesTheSeverity()
        {
            Db.Put("alt_diagnoses", "Code", "T100", "Severity", 1, "Inpatient", "T-4-10");
            Db.Put("alt_diagnoses", "Code", "T101", "Severity", 3, "Inpatient", "T-4-90");

            // The group comes from the principal T10.0 and the suffix 3 from the severity of the
            // secondary.
            Assert.Equal("T-4-10-3", Group(new[] { "T10.0", "T10.1" }, new string[0]));
        }

        [Fact]
        public void AnExcludedSecondaryDoesNotCount()
        {
            Db.Put("alt_diagnoses", "Code", "T110", "Severity", 1, "Inpatient", "T-4-11");
            Db.Put("alt_diagnoses", "Code", "T111", "Severity", 3, "Inpatient", "T-4-90");
            // T110 falls inside the range T105-T115 in the Principal list, so T111 cannot raise
            // the severity.
            Db.Put("alt_exclusions", "Code", "T111", "Principal", "A01,T105-T115");

            Assert.Equal("T-4-11-1", Group(new[] { "T110", "T111" }, new string[0]));

            // The principal stands in the second of two exclusion rows.
            Db.Put("alt_exclusions", "Principal", "T119", "Code", "T112");
            // Db.Put deletes by its first column, here Principal, so both rows for T112 stay in
            // the table.
            Db.Put("alt_exclusions", "Principal", "T110", "Code", "T112");
            Db.Put("alt_diagnoses", "Code", "T112", "Severity", 3, "Inpatient", "T-4-90");
            Assert.Equal("T-4-11-1", Group(new[] { "T110", "T112" }, new string[0]));
        }

        [Fact]
        public void AProcedureGroupIsChosenOverTheDiagnosisGroup()
        {
            Db.Put("alt_diagnoses", "Code", "T120", "Severity", 1, "Inpatient", "T-4-12");
            Db.Put("alt_procedures", "Code", "T9912", "Class", "I", "Inpatient", "T-1-12");

            // "T99.12" is expected to match the undotted T9912; T9999 has no row and is ignored,
            // and the severity still comes from the diagnosis.
            Assert.Equal("T-1-12-1", Group(new[] { "T120" }, new[] { "T99.12", "T9999" }));
        }

        [Fact]
        public void TheHierarchyPicksAmongProcedureGroups()
        {
            Db.Put("alt_diagnoses", "Code", "T130", "Severity", 1, "Inpatient", "T-4-13");
            Db.Put("alt_procedures", "Code", "T9930", "Class", "I", "Inpatient", "T-1-30");
            Db.Put("alt_procedures", "Code", "T9931", "Class", "II", "Inpatient", "T-1-31");
            Db.Put("alt_hierarchy1", "DRG", "T-1-30", "ID", 2, "PCAT", 5);
            Db.Put("alt_hierarchy1", "DRG", "T-1-31", "ID", 1, "PCAT", 1);

            // Both procedures give candidates; the T-1-31 row, with ID 1 and PCAT 1, wins over the
            // one with ID 2 and PCAT 5.
            Assert.Equal("T-1-31-1", Group(new[] { "T130" }, new[] { "T9930", "T9931" }));
        }

        [Fact]
        public void ARuleReadingACodeListNarrowsTheCandidates()
        {
            Db.Put("alt_diagnoses", "Code", "T140", "Severity", 1, "Inpatient", "O-6-13,T-4-40");
            Db.Put("alt_diagnoses", "Code", "T141", "Severity", 1, "Inpatient", "O-6-13,T-4-41");
            Db.Put("alt_14a", "Code", "T140");

            // Only T140 is listed in alt_14a, so with the Z370 secondary it keeps O-6-13, while
            // T141 falls back to its other candidate.
            Assert.Equal("O-6-13-1", Group(new[] { "T140", "Z370" }, new string[0]));
            Assert.Equal("T-4-41-1", Group(new[] { "T141", "Z370" }, new string[0]));
            // With procedures 3610 and 8854, only I-1-05 of the two candidates is expected to
            // remain.
            Assert.Equal("I-1-05", new RuleGrouper(new List<string> { "T140" }, new List<string> { "3610", "8854" })
                .PruneByRules("I-1-05,T-1-99"));
            // A failed read of the rule tables is expected to surface as a MySqlException.
            Db.WithConnection(Db.Unreachable, () => Assert.Throws<MySqlException>(() =>
                new RuleGrouper(new List<string> { "T140", "Z370" }, new List<string>()).PruneByRules("O-6-13,T-4-40")));
        }

        [Fact]
        public void GroupingClosesTheConnectionsItOpens()
        {
            Db.Put("alt_diagnoses", "Code", "T160", "Severity", 1, "Inpatient", "T-4-16");
            Db.Put("alt_procedures", "Code", "T9960", "Class", "I", "Inpatient", "T-1-60");
            Db.Put("alt_procedures", "Code", "T9961", "Class", "II", "Inpatient", "T-1-61");

            // Two open connections at a time are all that grouping needs.
            Db.WithConnection(new myglobal().getCon() + ";Max Pool Size=2;Connection Timeout=2", () =>
            {
                // Three runs share a pool of two: a connection left open by one run would make a
                // later run wait out the two-second timeout and fail.
                for (int i = 0; i < 3; i++)
                    Assert.Equal("T-1-60-1", Group(new[] { "T160" }, new[] { "T9960", "T9961" }));
            });
        }

        [Fact]
        public void PatientKindAndUnknownCodesDecideTheOutcome()
        {
            Db.Put("alt_diagnoses", "Code", "T150", "Severity", 2, "Inpatient", "T-4-15", "Outpatient", "T-5-15");

            // An outpatient takes the Outpatient column and the suffix 0 instead of the row's
            // severity 2.
            Assert.Equal("T-5-15-0", Group(new[] { "T150" }, new string[0], isInpatient: false));
            // The same row with isNewborn gives X-0-20-X, and the unknown principal T159 gives
            // X-0-00-X.
            Assert.Equal("X-0-20-X", Group(new[] { "T150" }, new string[0], isNewborn: true));
            Assert.Equal("X-0-00-X", Group(new[] { "T159" }, new string[0]));
        }
    }
}
