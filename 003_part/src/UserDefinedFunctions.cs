/*
 * These SQL Server CLR helpers are a constant greeting, a parser that turns number text with a
 * trailing minus into money, a pattern check for e-mail addresses, and the aggregate fn_liste,
 * which joins non-null strings with semicolons. The aggregate keeps its text in a StringBuilder
 * that Init recreates for each group, and Write and Read carry that text across serialization.
 */
using System;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;
using System.Text;
using System.IO;
using System.Text.RegularExpressions;

public class UserDefinedFunctions
{
	[Microsoft.SqlServer.Server.SqlFunction()]
	public static SqlString hallo()
	{
		return new SqlString("Hallo, ich komme aus der CLR ;-)");
	}

    [Microsoft.SqlServer.Server.SqlFunction()]
    public static SqlMoney fn_neg_zahl(SqlString sql_wert)
    {
        decimal decWert = 0.0M;

        string wert = null;

        // NULL gives NULL; its text "Null" is no number.
        if (sql_wert.IsNull)
        {
            return SqlMoney.Null;
        }

        wert = Convert.ToString(sql_wert);

        // A trailing minus moves to the front and any other minus signs are dropped, so
        // "1.234,50-" becomes "-1.234,50".
        if (wert.Substring((wert.Length - 1), 1) == "-")
        {
            wert = ("-" + wert.Replace("-", ""));
        }

        // Dots are removed before conversion, so "-1.234,50" becomes "-1234,50", and
        // Convert.ToDecimal then reads the remaining separator by the current culture.
        wert = wert.Replace(".", "");

        decWert = Convert.ToDecimal(wert);

        return decWert;
    }

    [Microsoft.SqlServer.Server.SqlFunction()]
    public static SqlBoolean fn_mail_ok(SqlString email)
    {
        string  mail       = Convert.ToString(email);
        Regex   ueberpruef = new Regex(@"^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,4}$");
        bool    gueltig    = ueberpruef.IsMatch(mail);

        return gueltig;
    }
}

    [Serializable]
    [Microsoft.SqlServer.Server.SqlUserDefinedAggregate(Format.UserDefined, IsInvariantToDuplicates = false, IsInvariantToNulls = true, IsInvariantToOrder = true, IsNullIfEmpty = true, MaxByteSize = 8000)]
    public struct fn_liste : IBinarySerialize
    {
        private StringBuilder Ergebnis;
        public void Init()

        {
            Ergebnis = new StringBuilder();
        }

        public void Accumulate(SqlString value)
        {
            if (!value.IsNull)
            {
                // Each value gets a leading ";", so inputs "a" and "b" build ";a;b", and Terminate
                // drops the first character.
                Ergebnis.Append((";" + Convert.ToString(value)));
            }
        }

        public void Merge(fn_liste value)
        {
            // The other partial result already carries its own leading separators, so it is
            // appended as it is.
            Ergebnis.Append(value.Ergebnis);
        }

        public SqlString Terminate()
        {
            // If no non-null value was accumulated, the builder is still empty and the aggregate
            // returns NULL.
            if (Convert.ToString(Ergebnis).Length == 0)
            {
                return SqlString.Null;
            }
            else
            {
                return new SqlString(Convert.ToString(Ergebnis).Substring(1));
            }
        }

        public void Read(System.IO.BinaryReader r)
        {
            // The whole joined text is stored as one length-prefixed string, and MaxByteSize 8000
            // limits that serialized form.
            Ergebnis = new StringBuilder(r.ReadString());
        }

        public void Write(System.IO.BinaryWriter w)
        {
            w.Write(Ergebnis.ToString());
        }
    }
