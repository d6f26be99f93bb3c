// Stand-in for SQL Server 2017 as host of CLR routines (not SQL Server itself): loads the net10.0 build of
// a registered assembly and calls a routine inside a transaction on wawi, as SQL Server does.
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
        catch (TargetInvocationException e)
        {
            output.WriteLine($"Msg: {(e.InnerException is PostgresException p ? p.MessageText : e.InnerException.Message)}");
            return false;
        }
        finally
        {
            Transaction.Current = null;
        }
        if (transaction.TransactionInformation.Status == TransactionStatus.Aborted)
            return false;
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
