// Stands in for SQL Server: runs each statement in SQLite as written, save for the T-SQL that the
// project's own SQL uses (TOP n, GETDATE(), EXEC name @args, CREATE PROCEDURE name @params AS body).
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlStandIn;

sealed class ResultSet
{
    public string[] Names;
    public Type[] Types;   // long, double or string
    public List<object[]> Rows = new();
}

sealed class Outcome
{
    public List<ResultSet> Sets = new();
    public int Affected;
}

sealed class Engine
{
    const RegexOptions Options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
    static readonly Regex CreateProcedure = new(@"^CREATE\s+PROC(?:EDURE)?\s+([\w.\[\]]+)(.*?)\bAS\s(.*)$", Options);
    static readonly Regex Exec = new(@"^EXEC(?:UTE)?\s+([\w.\[\]]+)(.*)$", Options);
    static readonly Regex Argument = new(@"\s*(?:(@\w+)\s*=\s*)?('(?:[^']|'')*'|[^,]+?)\s*(?:,|$)", Options);
    static readonly Regex Top = new(@"\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", Options);

    readonly SqliteConnection db;
    readonly object gate = new();

    public Engine(string path)
    {
        db = new SqliteConnection("Data Source=" + path);
        db.Open();
        Run("CREATE TABLE IF NOT EXISTS StandInProcedures (Name TEXT PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT)", new Dictionary<string, object>());
    }

    /// <summary>Runs a T-SQL batch with its parameters, named with their @.</summary>
    public Outcome Execute(string sql, Dictionary<string, object> values)
    {
        sql = Regex.Replace(sql, @"^(\s|--[^\n]*\n)*", "").TrimEnd().TrimEnd(';');
        lock (gate)
        {
            Match m = CreateProcedure.Match(sql);
            if (m.Success)
            {
                string names = string.Join(",", Regex.Matches(m.Groups[2].Value, @"@\w+").Select(p => p.Value));
                // SQL Server refuses a CREATE PROCEDURE for a name that already exists; this stub
                // silently replaces the stored body, which stays plain text until it is called.
                Run("INSERT OR REPLACE INTO StandInProcedures VALUES (@n, @p, @b)",
                    new Dictionary<string, object> { ["@n"] = Name(m.Groups[1].Value), ["@p"] = names, ["@b"] = m.Groups[3].Value });
                return new Outcome();
            }
            m = Exec.Match(sql);
            if (m.Success)
            {
                var arguments = new List<(string, object)>();
                foreach (Match a in Argument.Matches(m.Groups[2].Value.Trim()))
                    if (a.Groups[2].Value.Length > 0) arguments.Add((a.Groups[1].Value, Literal(a.Groups[2].Value, values)));
                return CallLocked(m.Groups[1].Value, arguments);
            }
            return Run(Translate(sql), values);
        }
    }

    /// <summary>Runs a stored procedure; an argument with no name takes the parameter at its place.</summary>
    public Outcome Call(string procedure, List<(string Name, object Value)> arguments)
    {
        lock (gate) return CallLocked(procedure, arguments);
    }

    Outcome CallLocked(string procedure, List<(string Name, object Value)> arguments)
    {
        procedure = Name(procedure);
        ResultSet found = Run("SELECT Params, Body FROM StandInProcedures WHERE Name = @n", new Dictionary<string, object> { ["@n"] = procedure }).Sets[0];
        if (found.Rows.Count == 0) throw new SqliteException("Could not find stored procedure '" + procedure + "'.", 2812);
        string[] parameters = ((string)found.Rows[0][0]).Split(',', StringSplitOptions.RemoveEmptyEntries);
        var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        for (int i = 0; i < arguments.Count; i++)
            values[arguments[i].Name is { Length: > 0 } named ? named : i < parameters.Length ? parameters[i] : "@" + i] = arguments[i].Value;
        var bound = new Dictionary<string, object>();
        foreach (string parameter in parameters)
        {
            // Default values in the parameter list are not read, so every declared parameter must
            // be supplied here, unlike SQL Server, where a parameter with a default may be left
            // out.
            if (!values.TryGetValue(parameter, out object value))
                throw new SqliteException("Procedure or function '" + procedure + "' expects parameter '" + parameter + "', which was not supplied.", 201);
            bound[parameter] = value;
        }
        return Run(Translate((string)found.Rows[0][1]), bound);
    }

    static string Name(string name) => name.Replace("[", "").Replace("]", "").Split('.').Last();

    static object Literal(string text, Dictionary<string, object> values)
    {
        if (text.StartsWith('@')) return values.TryGetValue(text, out object v) ? v : throw new SqliteException("Must declare the scalar variable \"" + text + "\".", 137);
        if (text.StartsWith('\'')) return text[1..^1].Replace("''", "'");
        if (text.Equals("NULL", StringComparison.OrdinalIgnoreCase)) return DBNull.Value;
        return long.TryParse(text, out long n) ? n : double.Parse(text, System.Globalization.CultureInfo.InvariantCulture);
    }

    static string Translate(string sql)
    {
        // GETDATE() becomes SQLite text accurate to the second, not a datetime value with
        // milliseconds as in SQL Server.
        sql = Regex.Replace(sql, @"\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase);
        Match top = Top.Match(sql);
        if (top.Success) sql = sql.Remove(top.Index, top.Length).Insert(top.Index, "SELECT ").TrimEnd().TrimEnd(';') + " LIMIT " + top.Groups[1].Value;
        return sql;
    }

    Outcome Run(string sql, Dictionary<string, object> values)
    {
        using SqliteCommand command = db.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in values) command.Parameters.AddWithValue(name, value ?? DBNull.Value);
        var outcome = new Outcome();
        using (SqliteDataReader reader = command.ExecuteReader())
        {
            do
            {
                if (reader.FieldCount == 0) continue;
                var set = new ResultSet { Names = new string[reader.FieldCount], Types = new Type[reader.FieldCount] };
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    set.Rows.Add(row);
                }
                for (int i = 0; i < set.Names.Length; i++)
                {
                    set.Names[i] = reader.GetName(i);
                    object first = set.Rows.Select(r => r[i]).FirstOrDefault(v => v is not DBNull);
                    // Column types come from the first non-null value, not from the table's schema
                    // as in SQL Server, so an all-null or empty column is sent as text.
                    set.Types[i] = first is long or double ? first.GetType() : typeof(string);
                }
                outcome.Sets.Add(set);
            } while (reader.NextResult());
            outcome.Affected = Math.Max(reader.RecordsAffected, 0);
        }
        return outcome;
    }
}
