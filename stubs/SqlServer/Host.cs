// Stand-in for SQL Server 2017 as host of CLR routines (not SQL Server itself): loads the net10.0 build of
// a registered assembly and calls a routine, or the triggers of a statement, inside a transaction on wawi.
using System.Data.SqlTypes;
using System.Reflection;
using System.Runtime.Loader;
using System.Transactions;
using Microsoft.SqlServer.Server;
using Npgsql;

public static class Host
{
    public const string PgText = "Host=127.0.0.1;Database=wawi;Username=wawi;Password=wawi";

    internal static NpgsqlConnection Pg;
    internal static NpgsqlTransaction PgTransaction;

    // The assemblies that wawi.sql registers.
    static readonly string[] Registered = ["003_part", "004_part"];

    // An assembly is found by its name as the build of this repository lays it out:
    // <name>/src/bin/<configuration>/net10.0/<name>.dll
    static Host()
    {
        var bin = new DirectoryInfo(AppContext.BaseDirectory);
        var root = bin.Parent.Parent.Parent.Parent.Parent.FullName;
        AssemblyLoadContext.Default.Resolving += (context, name) =>
        {
            var path = Path.Combine(root, name.Name, "src", "bin", bin.Parent.Name, bin.Name, name.Name + ".dll");
            return File.Exists(path) ? context.LoadFromAssemblyPath(path) : null;
        };
    }

    // exec <assembly> <routine> [args...]: a procedure or function by its name, an aggregate by its type's.
    public static void Exec(string assemblyName, string routine, string[] values, TextWriter output)
    {
        var types = Assembly.Load(assemblyName).GetTypes();
        var aggregate = types.FirstOrDefault(t => t.Name == routine && t.IsDefined(typeof(SqlUserDefinedAggregateAttribute)));
        Call(output, () =>
        {
            if (aggregate != null)
            {
                output.WriteLine(Text(Aggregate(aggregate, values)));
                return;
            }
            var method = types.SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Static)).Single(m => m.Name == routine);
            var parameters = method.GetParameters();
            var args = parameters.Select((p, i) => Convert(p.ParameterType.IsByRef ? p.ParameterType.GetElementType() : p.ParameterType, values[i])).ToArray();
            var result = method.Invoke(null, args);
            for (int i = 0; i < parameters.Length; i++)
                if (parameters[i].ParameterType.IsByRef)
                    output.WriteLine($"@{parameters[i].Name} = {Text(args[i])}");
            if (method.ReturnType != typeof(void))
                output.WriteLine($"return: {Text(result)}");
        });
    }

    // insert <table> col=value..., update <table> keycol=value col=value..., delete <table> col=value:
    // runs the statement, fills the pseudo-table inserted with the rows it wrote and calls each trigger
    // of a registered assembly whose SqlTrigger attribute names that table and that event.
    public static void Dml(string verb, string table, string[] pairs, TextWriter output)
    {
        var action = Enum.Parse<TriggerAction>(verb, true);
        var triggers = Registered.SelectMany(a => Assembly.Load(a).GetTypes()).SelectMany(t => t.GetMethods())
            .Where(m => m.GetCustomAttribute<SqlTriggerAttribute>() is { } t && t.Target == table.Split('.').Last()
                && t.Event.Contains(verb, StringComparison.OrdinalIgnoreCase)).ToList();
        var values = pairs.Select(p => p.Split('=', 2)).ToArray();
        var names = values.Select(v => v[0]).ToArray();
        var sql = action switch
        {
            TriggerAction.Insert => $"INSERT INTO {table} ({string.Join(", ", names)}) VALUES ({string.Join(", ", names.Select((_, i) => "@v" + i))})",
            TriggerAction.Update => $"UPDATE {table} SET {string.Join(", ", names.Skip(1).Select((n, i) => $"{n} = @v{i + 1}"))} WHERE {names[0]} = @v0",
            _ => $"DELETE FROM {table} WHERE {names[0]} = @v0"
        };
        int rows = 0;
        if (Call(output, () =>
        {
            new NpgsqlCommand($"CREATE TEMP TABLE inserted ON COMMIT DROP AS SELECT * FROM {table} WITH NO DATA", Pg, PgTransaction).ExecuteNonQuery();
            using var command = new NpgsqlCommand(action == TriggerAction.Delete ? sql : $"WITH w AS ({sql} RETURNING *) INSERT INTO inserted SELECT * FROM w", Pg, PgTransaction);
            for (int i = 0; i < values.Length; i++)
                command.Parameters.Add(new NpgsqlParameter("v" + i, NpgsqlTypes.NpgsqlDbType.Unknown) { Value = values[i][1] == "NULL" ? DBNull.Value : values[i][1] });
            rows = command.ExecuteNonQuery();
            var written = action == TriggerAction.Update ? names[1..] : action == TriggerAction.Insert ? names : [];
            using (var reader = new NpgsqlCommand("SELECT * FROM inserted LIMIT 0", Pg, PgTransaction).ExecuteReader())
                SqlContext.TriggerContext = new SqlTriggerContext(action,
                    Enumerable.Range(0, reader.FieldCount).Select(i => written.Contains(reader.GetName(i))).ToArray());
            foreach (var trigger in triggers)
                trigger.Invoke(null, null);
        }))
            output.WriteLine($"({rows} rows affected)");
    }

    // As SQL Server does in a parallel plan, a second instance takes part of the values and is merged
    // after a round through Write and Read.
    static object Aggregate(Type type, string[] values)
    {
        object Started()
        {
            var instance = Activator.CreateInstance(type);
            type.GetMethod("Init").Invoke(instance, null);
            return instance;
        }
        var first = Started();
        var second = Started();
        var accumulate = type.GetMethod("Accumulate");
        for (int i = 0; i < values.Length; i++)
            accumulate.Invoke(i < values.Length / 2 ? first : second, [Convert(accumulate.GetParameters()[0].ParameterType, values[i])]);
        var stream = new MemoryStream();
        ((IBinarySerialize)second).Write(new BinaryWriter(stream));
        stream.Position = 0;
        var copy = Activator.CreateInstance(type);
        ((IBinarySerialize)copy).Read(new BinaryReader(stream));
        type.GetMethod("Merge").Invoke(first, [copy]);
        return type.GetMethod("Terminate").Invoke(first, null);
    }

    // Runs a routine inside a transaction on wawi, which is Transaction.Current, and commits it unless
    // the routine failed or rolled the transaction back.
    static bool Call(TextWriter output, Action routine)
    {
        using var pg = new NpgsqlConnection(PgText);
        pg.Open();
        using var pgTransaction = pg.BeginTransaction();
        using var transaction = new CommittableTransaction();
        (Pg, PgTransaction, Transaction.Current, SqlContext.Pipe) = (pg, pgTransaction, transaction, new SqlPipe(output));
        try
        {
            routine();
        }
        catch (Exception e) when (e is TargetInvocationException or NpgsqlException)
        {
            e = e.InnerException ?? e;
            output.WriteLine($"Msg: {(e is PostgresException p ? p.MessageText : e.Message)}");
            return false;
        }
        finally
        {
            Transaction.Current = null;
        }
        if (transaction.TransactionInformation.Status == TransactionStatus.Aborted)
        {
            output.WriteLine("The transaction ended in the trigger. The batch has been aborted.");
            return false;
        }
        pgTransaction.Commit();
        transaction.Commit();
        return true;
    }

    static object Convert(Type type, string text) =>
        text == "NULL" ? type.GetField("Null").GetValue(null)
        : type == typeof(SqlString) ? new SqlString(text)
        : type.GetMethod("Parse", [typeof(string)]).Invoke(null, [text]);

    // A value of a Sql type as Npgsql takes it.
    internal static object Plain(object value) =>
        value is INullable { IsNull: true } ? DBNull.Value
        : value is SqlByte b ? (short)b.Value
        : value.GetType().GetProperty("Value")?.GetValue(value) ?? value;

    internal static string Text(object value) =>
        value is null or DBNull or INullable { IsNull: true } ? "NULL" : value.ToString();
}
