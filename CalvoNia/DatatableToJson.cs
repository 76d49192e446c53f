/*
 * Builds a JSON array text from a DataTable, one object per row keyed by column name, and passes
 * every name and cell text through Escape so they stay valid inside JSON strings.
 */
using System.Text;
using System.Data;

namespace CalvoNia
{
    public class DatatableToJson
    {
        public string ConvertDataTableToJSON(DataTable table)
        {
            var json = new StringBuilder();
            // With no rows nothing is appended, so an empty table yields an empty string, not
            // "[]".
            if (table.Rows.Count > 0)
            {
                json.Append("[");
                for (int i = 0; i < table.Rows.Count; ++i)
                {
                    json.Append("{");
                    // Each cell is written as a quoted JSON string via ToString(), numbers
                    // included; only the last column omits the trailing comma.
                    for (int j = 0; j < table.Columns.Count; ++j)
                    {
                        if (j < table.Columns.Count - 1)
                        {
                            json.Append("\"" + Escape(table.Columns[j].ColumnName) + "\":\"" + Escape(table.Rows[i][j].ToString()) + "\",");
                        }
                        else if (j == table.Columns.Count - 1)
                        {
                            json.Append("\"" + Escape(table.Columns[j].ColumnName) + "\":\"" + Escape(table.Rows[i][j].ToString()) + "\"");
                        }
                    }
                    // Commas go only between row objects, so the array never ends with a dangling
                    // comma.
                    if (i == table.Rows.Count - 1)
                    {
                        json.Append("}");
                    }
                    else
                    {
                        json.Append("},");
                    }
                }
                json.Append("]");

            }
            return json.ToString();
        }

        private static string Escape(string value)
        {
            var escaped = new StringBuilder();
            foreach (char ch in value)
            {
                if (ch == '"' || ch == '\\')
                {
                    escaped.Append('\\').Append(ch);
                }
                else if (ch < ' ')
                {
                    escaped.Append("\\u").Append(((int)ch).ToString("x4"));
                }
                else
                {
                    escaped.Append(ch);
                }
            }
            return escaped.ToString();
        }
    }
}
