/*
 * Checks how InaCbgResultProcessor.processresult2 corrects a raw grouper result. It turns the
 * numeric severity suffix into a Roman one, and moves or refuses groups by sex, discharge status,
 * age flag, birth weight, procedure and diagnoses. No database rows are seeded, so every
 * expectation here rests on the processor's own rules.
 */
using System.Collections.Generic;
using Xunit;

namespace xengine.Tests
{
    public class InaCbgResultProcessorTests
    {
        /// <summary>
        /// Defaults to sex "2", dds "1", weight "0" and diagnosis K358, with the procedure wrapped
        /// in a one-item list that holds an empty string by default.
        /// </summary>
        private static string Process(string result, string sex = "2", string dds = "1", string weight = "0",
            bool isYoung = false, string proc = "", params string[] diags)
        {
            var d = new List<string>(diags.Length > 0 ? diags : new[] { "K358" });
            return new InaCbgResultProcessor().processresult2(result, sex, dds, weight, isYoung, new List<string> { proc }, d);
        }

        [Fact]
        public void CorrectsAGroupAndAddsTheSeveritySuffix()
        {
            Assert.Equal("K-4-10-II", Process("K-4-10-2"));
        }

        [Fact]
        public void SexSendsGroupsOfTheOtherSexToErrors()
        {
            Assert.Equal("X-0-13-X", Process("W-4-10-2", sex: "1"));
            // A K group passes for sex "1" on its own, but the added O800 diagnosis turns it into
            // an error.
            Assert.Equal("X-0-13-X", Process("K-4-10-1", sex: "1", diags: new[] { "K358", "O800" }));
            Assert.Equal("X-0-14-X", Process("V-1-10-1", sex: "2"));
            // The numeric prefixes 33 and 34 are resolved by sex and procedure: 6371 and 6631 each
            // pick a group, and with no procedure the sex "2" case is refused.
            Assert.Equal("W-4-12-I", Process("33-4-11-1", sex: "2"));
            Assert.Equal("V-1-13-I", Process("34-4-11-1", sex: "1", proc: "6371"));
            Assert.Equal("W-1-12-I", Process("34-4-11-1", sex: "2", proc: "6631"));
            Assert.Equal("X-0-14-X", Process("34-4-11-1", sex: "2"));
        }

        [Fact]
        public void WeightBandsRegroupNewborns()
        {
            // The P-8-07 lines show the bands: 900 gives 02, 1000 gives 04, 1500 gives 05, 2499
            // gives 06, and 2500 leaves 07.
            Assert.Equal("P-8-02-I", Process("P-8-07-1", weight: "900"));
            Assert.Equal("P-8-04-I", Process("P-8-07-1", weight: "1000"));
            Assert.Equal("P-8-05-I", Process("P-8-07-1", weight: "1500"));
            Assert.Equal("P-8-06-I", Process("P-8-07-1", weight: "2499"));
            Assert.Equal("P-8-07-I", Process("P-8-07-1", weight: "2500"));
            Assert.Equal("P-8-03-I", Process("P-8-08-1", weight: "500"));
            // Some groups are refused for the given weight instead of being moved.
            Assert.Equal("X-0-17-X", Process("P-8-03-1", weight: "1000"));
            Assert.Equal("X-0-17-X", Process("P-8-11-1", weight: "3000"));
            Assert.Equal("P-8-13-I", Process("P-8-15-1", weight: "2000"));
            Assert.Equal("P-9-17-I", Process("P-9-11-1", weight: "2500"));
            Assert.Equal("P-9-14-I", Process("P-9-14-1", weight: "2500"));
            Assert.Equal("X-0-17-X", Process("P-9-16-1", weight: "900"));
            // A listed procedure moves any P-8 group to P-8-07 before the bands apply.
            Assert.Equal("P-8-04-I", Process("P-8-14-1", weight: "1200", proc: "9672"));
        }

        [Fact]
        public void DischargeStatusAndAgeDecideSomeGroups()
        {
            // P-8-10 needs dds "2"; the default "1" refuses it.
            Assert.Equal("P-8-10-I", Process("P-8-10-1", dds: "2"));
            Assert.Equal("X-0-16-X", Process("P-8-10-1", dds: "1"));
            Assert.Equal("X-0-06-X", Process("P-9-10-1", dds: "3"));
            // isYoung refuses the O-6 group that passes without it.
            Assert.Equal("X-0-20-X", Process("O-6-10-1", isYoung: true));
            Assert.Equal("O-6-10-I", Process("O-6-10-1"));
        }

        [Fact]
        public void DiagnosesOverrideTheSeverity()
        {
            // O151 lifts severity 1 to III, while O150 with O141 lowers 3 to II, and O141 with
            // R104 lowers it to I.
            Assert.Equal("K-4-10-III", Process("K-4-10-1", diags: new[] { "K358", "O151" }));
            Assert.Equal("K-4-10-II", Process("K-4-10-3", diags: new[] { "K358", "O150", "O141" }));
            Assert.Equal("R-4-10-I", Process("R-4-10-3", diags: new[] { "R104", "O141" }));
            // Without those diagnoses, the 3 simply becomes III.
            Assert.Equal("R-4-10-III", Process("R-4-10-3", diags: new[] { "R560" }));
            // Severity 0 stays the digit 0 and is not overridden.
            Assert.Equal("K-4-10-0", Process("K-4-10-0", diags: new[] { "K358", "O150" }));
        }

        [Fact]
        public void AResultWithoutADashIsReturnedUnchanged()
        {
            Assert.Equal("nodash", Process("nodash"));
        }
    }
}
