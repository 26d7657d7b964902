/*
 * Checks the string helpers of SpecialGroupRepository and its lookup in dental_specialgroups.
 */
using Xunit;

namespace xengine.Tests
{
    public class SpecialGroupRepositoryTests
    {
        [Fact]
        public void ScDescNamesTheDisabilityAndTheKindOfStay()
        {
            var repository = new SpecialGroupRepository();
            // A leading S or C names the kind of stay, followed by " - "; otherwise "None" is
            // joined straight to the text for the Roman suffix, and X gives "None" again.
            Assert.Equal("Sub Acute - Mild Disability", repository.scDesc("SK-4-10-I"));
            Assert.Equal("Chronic - Severe Disability", repository.scDesc("CK-4-10-III"));
            Assert.Equal("NoneModerate Disability", repository.scDesc("K-4-10-II"));
            Assert.Equal("Sub Acute - Extreme Disability", repository.scDesc("SK-4-10-IV"));
            Assert.Equal("NoneNone", repository.scDesc("K-4-10-X"));
        }

        [Fact]
        public void ADLscoreGivesTheRomanBand()
        {
            var repository = new SpecialGroupRepository();
            // Of the values tested, 11 and 61 give X, 23.5 is still I, 24 is II and 36 is III.
            Assert.Equal("X", repository.ADLscore("11"));
            Assert.Equal("I", repository.ADLscore("23.5"));
            Assert.Equal("II", repository.ADLscore("24"));
            Assert.Equal("III", repository.ADLscore("36"));
            Assert.Equal("IV", repository.ADLscore("60.9"));
            Assert.Equal("X", repository.ADLscore("61"));
        }

        [Fact]
        public void SpecialgroupDentalReadsTheDentalGroup()
        {
            Db.Put("dental_specialgroups", "CBG", "T-3-10-0", "dental", "TD-01", "Description2", "Crown");
            var repository = new SpecialGroupRepository();

            Assert.Equal(new[] { "TD-01", "Crown" }, repository.specialgroupDental("T-3-10-0"));
            // A CBG with no row gives "None" twice.
            Assert.Equal(new[] { "None", "None" }, repository.specialgroupDental("T-3-99-0"));
        }
    }
}
