/*
 * Five SQL Server CLR procedures book a stock quantity into dbo.lagerstand through the caller's
 * context connection. Each first adds stk to menge on the row that matches artnr and lagnr. Only
 * if no row was updated does it insert a new row with stk as the starting menge. The resulting
 * count, or -1 when the insert throws, goes back to the caller in a different way per procedure:
 * an output parameter, a one-row result set, the return value, a message, or an output parameter
 * plus an optional result set. Each call opens and closes its own connection, and the procedures
 * share no state.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;

public class StoredProcedures
{
    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void sp_lagerbuchung_clr_output(SqlInt32 artikel, SqlByte lager, SqlInt32 stk, ref SqlInt32 anzahl)
    {
        string SQL = null;
        SqlCommand cmd = null;
        // The context connection runs inside the calling session, so the update and insert take
        // part in the caller's current work instead of opening a separate login.
        SqlConnection cnn = new SqlConnection("context connection=true");
        cnn.Open();
        SQL = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        cmd = new SqlCommand(SQL, cnn);
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);
        // ExecuteNonQuery yields the number of updated rows. A value of 0 means no lagerstand row
        // exists yet for this artnr/lagnr pair, for example the first booking of an article into a
        // store.
        anzahl = cmd.ExecuteNonQuery();
        if (anzahl == 0)
        {
            // The insert reuses the same command and its three parameters, changing only the text.
            // An exception from the update is not caught and leaves the procedure, but any
            // exception from the insert is swallowed and reported as -1.
            try
            {
                SQL = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";
                cmd.CommandText = SQL;
                anzahl = cmd.ExecuteNonQuery();
            }
            catch
            {
                anzahl = -1 ;
            }            
        }
        cmd.Dispose();
        cnn.Close();
    }

    [Microsoft.SqlServer.Server.SqlProcedure]
    public static void sp_lagerbuchung_clr_select(SqlInt32 artikel, SqlByte lager, SqlInt32 stk)
    {
        string SQL = null;
        int anzahl = 0;
        SqlCommand cmd = null;
        SqlConnection cnn = new SqlConnection("context connection=true");
        // A single Int column named Ergebnis describes the one-row result set that carries the
        // count.
        SqlMetaData Spalte = new SqlMetaData("Ergebnis", SqlDbType.Int);
        SqlDataRecord Zeile = new SqlDataRecord(Spalte);
        cnn.Open();
        SQL = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        cmd = new SqlCommand(SQL, cnn);
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);
        anzahl = cmd.ExecuteNonQuery();
        if (anzahl == 0)
        {
            try
            {
                SQL = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";
                cmd.CommandText = SQL;
                anzahl = cmd.ExecuteNonQuery();
            }
            catch
            {
                anzahl = -1;
            }
        }
        cmd.Dispose();
        cnn.Close();

        // The row is sent only after the connection is closed, so the caller gets exactly one row
        // holding the count: for example 1 after a single-row update or insert, or -1 after a
        // failed insert.
        Zeile.SetValue(0, anzahl);
        SqlContext.Pipe.SendResultsStart(Zeile);
        SqlContext.Pipe.SendResultsRow(Zeile);
        SqlContext.Pipe.SendResultsEnd();
    }

    [Microsoft.SqlServer.Server.SqlProcedure()]
    public static SqlInt32 sp_lagerbuchung_clr_return(SqlInt32 artikel, SqlByte lager, SqlInt32 stk)
    {
        string SQL = null;
        SqlCommand cmd = null;
        int anzahl = 0;
        SqlConnection cnn = new SqlConnection("context connection=true");
        cnn.Open();
        SQL = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        cmd = new SqlCommand(SQL, cnn);
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);
        anzahl = cmd.ExecuteNonQuery();
        if (anzahl == 0)
        {
            try
            {
                SQL = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";
                cmd.CommandText = SQL;
                anzahl = cmd.ExecuteNonQuery();
            }
            catch
            {
                anzahl = -1;
            }
        }
        cmd.Dispose();
        cnn.Close();
        // The count comes back as the procedure's return value, read in T-SQL with EXEC @rc = ...,
        // and -1 shares this channel with the row counts.
        return anzahl;
    }

    [Microsoft.SqlServer.Server.SqlProcedure()]
    public static void sp_lagerbuchung_clr_print(SqlInt32 artikel, SqlByte lager, SqlInt32 stk)
    {
        string SQL = null;
        int anzahl = 0;
        SqlCommand cmd = null;
        SqlConnection cnn = new SqlConnection("context connection=true");
        cnn.Open();
        SQL = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        cmd = new SqlCommand(SQL, cnn);
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);
        anzahl = cmd.ExecuteNonQuery();
        if (anzahl == 0)
        {
            try
            {
                SQL = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";
                cmd.CommandText = SQL;
                anzahl = cmd.ExecuteNonQuery();
            }
            catch
            {
                anzahl = -1;
            }
        }
        cmd.Dispose();
        cnn.Close();
        // Pipe.Send with a string reaches the client as an informational message, like PRINT, and
        // not as a result set.
        SqlContext.Pipe.Send(Convert.ToString(anzahl));
    }

    [Microsoft.SqlServer.Server.SqlProcedure()]
    public static void sp_lagerbuchung_clr_kombi(SqlInt32 artikel, SqlByte lager, SqlInt32 stk, ref SqlInt32 anzahl, SqlBoolean zeilenausgabe)
    {
        string SQL = null;
        SqlCommand cmd = null;
        SqlConnection cnn = new SqlConnection("context connection=true");
        SqlMetaData Spalte = new SqlMetaData("Ergebnis", System.Data.SqlDbType.Int);
        SqlDataRecord Zeile = new SqlDataRecord(Spalte);
        cnn.Open();
        SQL = "UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;";
        cmd = new SqlCommand(SQL, cnn);
        cmd.Parameters.AddWithValue("@artikel", artikel);
        cmd.Parameters.AddWithValue("@lager", lager);
        cmd.Parameters.AddWithValue("@stk", stk);
        // The output parameter receives the update count here and is overwritten by the insert's
        // count or -1 when no row was updated.
        anzahl = cmd.ExecuteNonQuery();        
        if (anzahl == 0)
        {
            try
            {
                SQL = "INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);";
                cmd.CommandText = SQL;
                anzahl = cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                anzahl = -1;
            }
        }
        cmd.Dispose();
        cnn.Close();
        // A NULL zeilenausgabe makes the comparison NULL, which the if treats as false, so only an
        // explicit true sends the one-row result set.
        if (zeilenausgabe == true)
        {
            Zeile.SetValue(0, anzahl);
            SqlContext.Pipe.SendResultsStart(Zeile);
            SqlContext.Pipe.SendResultsRow(Zeile);
            SqlContext.Pipe.SendResultsEnd();
        }
    }
}
