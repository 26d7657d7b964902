// Stand-in for LumenWorks.Framework.IO.Csv.CsvReader, which NuGet does not serve here. It holds
// only the members DataGateway.ReadCSV calls and hands the parsing, quoted fields included, on to
// the framework's Microsoft.VisualBasic.FileIO.TextFieldParser.
using System;
using System.IO;
using Microsoft.VisualBasic.FileIO;

namespace LumenWorks.Framework.IO.Csv
{
    public class CsvReader : IDisposable
    {
        private readonly TextFieldParser parser;
        private readonly string[] headers;
        private string[] fields;
        private bool firstRecordPending;

        public CsvReader(TextReader reader, bool hasHeaders, char delimiter)
        {
            parser = new TextFieldParser(reader);
            parser.SetDelimiters(delimiter.ToString());
            parser.HasFieldsEnclosedInQuotes = true;
            parser.TrimWhiteSpace = false;
            // The first record fixes the field count; without headers it is also the first data record.
            fields = parser.ReadFields() ?? new string[0];
            FieldCount = fields.Length;
            headers = hasHeaders ? fields : new string[0];
            firstRecordPending = !hasHeaders;
        }

        public int FieldCount { get; private set; }

        public string[] GetFieldHeaders()
        {
            return headers;
        }

        public bool ReadNextRecord()
        {
            if (firstRecordPending)
            {
                firstRecordPending = false;
                return FieldCount > 0;
            }
            fields = parser.ReadFields();
            return fields != null;
        }

        public string this[int field]
        {
            get { return fields[field]; }
        }

        public void Dispose()
        {
            parser.Dispose();
        }
    }
}
