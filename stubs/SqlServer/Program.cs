// Stand-in for SQL Server 2017, not SQL Server itself, on PostgreSQL (database wawi, made afresh from
// wawi.sql beside this file by stubs/start).
//   serve                              TDS on 127.0.0.1:1433 for the client of 001_ADONET
//   exec <assembly> <routine> [args]   calls a CLR routine of 003_part or 004_part ("NULL" gives Null)
//   insert|update|delete <table> col=value...   runs the statement and the table's CLR triggers
switch (args.FirstOrDefault())
{
    case "serve": Tds.Serve(Host.PgText); break;
    case "exec" when args.Length > 2: Host.Exec(args[1], args[2], args[3..], Console.Out); break;
    case "insert" or "update" or "delete" when args.Length > 2: Host.Dml(args[0], args[1], args[2..], Console.Out); break;
    default: Console.Error.WriteLine("usage: SqlServer serve | exec <assembly> <routine> [args...] | insert|update|delete <table> col=value..."); return 1;
}
return 0;
