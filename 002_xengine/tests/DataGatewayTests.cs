/*
 * Exercises DataGateway against the MySQL database named by myglobal.getCon: record validation
 * against alt_diagnoses, CSV writing and reading, grid export, the ADL weight bands, both
 * calculateTariff overloads and the ICHI to ICD-9-CM mapping. Tests that read the database first
 * seed their own rows with Db.Put, which deletes any row with the same key before inserting, so
 * each rerun starts from the same state. Db.WithConnection swaps XENGINE_DB for a connection
 * string that cannot be reached, to check how each call behaves when the database is down.
 */
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using MySql.Data.MySqlClient;
using Xunit;

namespace xengine.Tests
{
    public class DataGatewayTests
    {
        /// <summary>
        /// The defaults together form a record that the seeded T011 row accepts, so each test
        /// changes one argument and the returned code points at that field alone.
        /// </summary>
        private static string Validate(string ptd = "1", string los = "5", string aaiy = "44", string aaid = "0",
            string bw = "0", string sex = "1", string dds = "1", string diag = "T01.1")
        {
            // A null diag sends an empty diagnosis list and an empty string, which is expected to
            // give X-0-11-X rather than the X-0-10-X of a blank diag.
            var diags = diag == null ? new List<string>() : new List<string> { diag };
            return new DataGateway().validatedata2(ptd, "2024-01-01", "2024-01-05", los, "1980-01-01", aaiy, aaid, bw,
                sex, dds, diag ?? "", diags, new List<string> { "" });
        }

        [Fact]
        public void ValidatesARecordAgainstTheDiagnosisTable()
        {
            // The row is stored without the dot, yet the default diag "T01.1" is expected to match
            // it.
            Db.Put("alt_diagnoses", "Code", "T011", "Severity", 1, "Inpatient", "T-4-10");
            Assert.Equal("valid", Validate());
            Assert.Equal("X-0-11-X", Validate(diag: "T01.9"));
            // With the database down, the call is expected to return the unknown-diagnosis code
            // instead of throwing; the timer in WithConnection closes any message box the failed
            // lookup opens.
            Db.WithConnection(Db.Unreachable, () => Assert.Equal("X-0-11-X", Validate()));
        }

        [Fact]
        public void EachFaultyFieldGivesItsOwnCode()
        {
            Assert.Equal("X-0-11-X", Validate(diag: null));
            Assert.Equal("X-0-01-X", Validate(ptd: " "));
            Assert.Equal("X-0-01-X", Validate(ptd: "3"));
            // los "5" passes with the default ptd, so this pair shows that the check on los
            // depends on ptd.
            Assert.Equal("X-0-04-X", Validate(ptd: "2", los: "3"));
            Assert.Equal("X-0-06-X", Validate(aaiy: "0", aaid: "0"));
            Assert.Equal("X-0-06-X", Validate(aaiy: "x"));
            Assert.Equal("X-0-06-X", Validate(aaid: "x"));
            Assert.Equal("X-0-07-X", Validate(aaiy: "0", aaid: "3", bw: "0"));
            Assert.Equal("X-0-08-X", Validate(sex: "3"));
            Assert.Equal("X-0-09-X", Validate(dds: "6"));
            Assert.Equal("X-0-10-X", Validate(diag: " "));
        }

        [Fact]
        public void WriteCSVThenReadCSVKeepsAQuotedComma()
        {
            string path = Path.GetTempFileName();
            var gateway = new DataGateway();
            gateway.WriteCSV(path, new List<List<string>> {
                new List<string> { "Code", "Name" }, new List<string> { "A01", "Fever, high" } }, ",");

            // ReadCSV takes the delimiter as a char; the header row comes back as the first
            // record, and the count check shows no extra record after the last line.
            var records = gateway.ReadCSV(path, ',');

            Assert.Equal(new[] { "Code", "Name" }, records[0]);
            Assert.Equal(new[] { "A01", "Fever, high" }, records[1]);
            Assert.Equal(2, records.Count);
        }

        [Fact]
        public void ExportGridToCsvWritesHeadersAndRowsQuoted()
        {
            string path = Path.GetTempFileName();
            var grid = new DataGridView();
            grid.Columns.Add("c1", "Code");
            grid.Columns.Add("c2", "Name");
            grid.Rows.Add("A01", "Fever, high");

            new DataGateway().ExportGridToCsv(path, grid);

            // Headers come from the column header texts, not the column names, and every cell is
            // quoted, the comma-free ones too.
            Assert.Equal(new[] { "\"Code\",\"Name\"", "\"A01\",\"Fever, high\"" }, File.ReadAllLines(path));
        }

        [Fact]
        public void ADLscoreGivesTheWeightOfItsBand()
        {
            var gateway = new DataGateway();
            // Of the values tested, 11.9 lies below the first band and 61 above the last, and both
            // score 0.
            Assert.Equal(0, gateway.ADLscore("11.9"));
            Assert.Equal(0.25, gateway.ADLscore("12"));
            Assert.Equal(0.5, gateway.ADLscore("24"));
            Assert.Equal(0.75, gateway.ADLscore("47.5"));
            Assert.Equal(1, gateway.ADLscore("60"));
            Assert.Equal(0, gateway.ADLscore("61"));
        }

        [Fact]
        public void CalculateTariffAddsTheAdjustmentsAndSpecialCases()
        {
            Db.Put("ina_tariff", "INACBG", "T-4-20-I", "O1R2H3T1", 1000000);
            Db.Put("ina_specialgroups", "code", "TSP1", "code2", "TSP1-a", "lists", "", "inacbg", "", "ri", "", "H3", 0.5);
            var gateway = new DataGateway();

            // The result is a '#'-separated string; field 1 holds the tariff.
            string[] full = gateway.calculateTariff("1", "2", "3", "1", "T-4-20-I", "SA", "None", "TSP1-a",
                "None", "None", "None", "30", "30", "52").Split('#');
            // The same call with an empty second argument gives "0" as the tariff.
            string[] noClass = gateway.calculateTariff("1", "", "3", "1", "T-4-20-I", "SA", "None", "TSP1-a",
                "None", "None", "None", "30", "30", "52").Split('#');

            // 1,000,000 + 0.375 x 0.5 x (52 - 42) x 879,103 + 0.5 x 1,000,000
            Assert.Equal(3148318.125, double.Parse(full[1]));
            Assert.Equal("0", noClass[1]);
            // Unlike validatedata2, calculateTariff is expected to let the MySqlException through.
            Db.WithConnection(Db.Unreachable, () => Assert.Throws<MySqlException>(() => new DataGateway().calculateTariff("1", "2", "3", "1",
                "T-4-20-I", "SA", "None", "TSP1-a", "None", "None", "None", "30", "30", "52")));
        }

        [Fact]
        public void CalculateTariffGivesTheBaseTariffAndAverageStay()
        {
            Db.Put("dornelio_tariff", "unucbg", "T-4-21-I", "tariff", 2000000, "alos", 4.5);

            // The six-argument overload reads dornelio_tariff: field 1 is its tariff and field 2
            // its alos.
            string[] parts = new DataGateway().calculateTariff("T-4-21-I", "None", "None", "30", "30", "5").Split('#');

            Assert.Equal(2000000, double.Parse(parts[1]));
            Assert.Equal(4.5, double.Parse(parts[2]));
            Db.WithConnection(Db.Unreachable, () => Assert.Throws<MySqlException>(() =>
                new DataGateway().calculateTariff("T-4-21-I", "None", "None", "30", "30", "5")));
        }

        [Fact]
        public void Change2icd9cmMapsCodesAndDropsUnmappedOnes()
        {
            Db.Put("alt_ichimap", "ichi", "TICHI1", "code", "99.04");

            // The trailing space in "TICHI1 " still matches, the dot of 99.04 is dropped, and
            // TICHI9, which has no row, is left out of the result.
            var mapped = new DataGateway().change2icd9cm(new List<string> { "TICHI1 ", "TICHI9" });

            Assert.Equal(new[] { "9904" }, mapped);
        }
    }
}
