/*
 * A CLR trigger on the uploads table keeps its rows in step with files on disk. Deletes are always
 * rolled back. Updates are rolled back when kunde or datei is among the updated columns. Inserts
 * move each named file from the upload folder into a folder per customer and day, after
 * LiegtInOrdner checks both paths.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;
using System.IO;
using System.Collections.Generic;
using System.Transactions;

public class Triggers
{
    [Microsoft.SqlServer.Server.SqlTrigger (Name="uploads_ins", Target="uploads", Event="FOR INSERT, UPDATE, DELETE")]
    public static void uploads_ins ()
    {
		// neue Datei in win, uploads: auf vorhandensein prüfen, nach projekte/ kunde kopieren
		
		String dateiname = null;
		String kunde = null;
		String d_quelle = null;
		String d_ziel = null;
		String pfad = null;
		String uploadordner = null;

		SqlCommand cmd = null;

		SqlConnection cnn = new SqlConnection("context connection=true");

		SqlDataReader reader = null;

		String SQL = null;

		SqlTriggerContext triggContext = SqlContext.TriggerContext;

		// A failed rollback is swallowed, so this branch raises no error.
		if (triggContext.TriggerAction == TriggerAction.Delete)
		{
			try
			{
				Transaction.Current.Rollback();
			}
			catch
			{
			}
		}
		else
		{
			if (triggContext.TriggerAction == TriggerAction.Update)
			{
            	int upcount = triggContext.ColumnCount - 1;
            	bool columnfound = false;
				String columnname = "";
				cnn.Open();
				SQL = "SELECT * FROM inserted;";
            	cmd = new SqlCommand(SQL, cnn);
            	reader = cmd.ExecuteReader();
				reader.Read();
				
            	// Column indexes are mapped to names through the reader over inserted, which
            	// returns the table's columns in order. The loop stops at the first kunde or datei
            	// match.
            	for (int i = 0; i <= upcount; i++)
            	{
                	if (triggContext.IsUpdatedColumn(i))
                	{
                	    columnname = reader.GetName(i);
		    			if (columnname=="kunde" || columnname=="datei")
					    {
						    columnfound = true;
						    break;
					    	}
				   }
				}
				reader.Close();
				cmd.Dispose();
				cnn.Close();
				if(columnfound)
			   	{
					try
					{
						Transaction.Current.Rollback();
					}
					catch
					{
					}
			    	}
		   }
		   else
		   {
		   		uploadordner = @"c:\inetpub\wwwroot\uploads\";
				pfad = @"d:\projekte\dateien\";
				SQL = "SELECT datei, kunde FROM inserted;";
				cnn.Open();
				cmd = new SqlCommand(SQL, cnn);
				reader = cmd.ExecuteReader();
				dateiname = "leer";
				List<String[]> verschoben = new List<String[]>();
				while(reader.Read())
				{
					dateiname = reader.GetString(0);
					kunde = Convert.ToString(reader.GetInt32(1));
					d_quelle = uploadordner + dateiname;
					// For kunde 42 the target is d:\projekte\dateien\42\ followed by today's date
					// as yyyy-MM-dd.
					d_ziel = pfad + kunde + @"\" + DateTime.Today.ToString("yyyy-MM-dd");
					// A missing source file, or a dateiname whose ..\ segments resolve outside
					// either base folder, takes the rollback branch.
					if(LiegtInOrdner(uploadordner, d_quelle) && LiegtInOrdner(d_ziel, d_ziel + @"\" + dateiname) && File.Exists(d_quelle))
					{
						if(!(Directory.Exists(d_ziel)))
						{
							Directory.CreateDirectory(d_ziel); 
						}
						d_ziel = d_ziel + @"\" + dateiname;
						// Copying with overwrite and then deleting replaces any file of the same
						// name in the target. The pair is recorded so it can be moved back later.
						File.Copy(d_quelle,d_ziel, true);
						File.Delete(d_quelle);
						verschoben.Add(new String[] { d_quelle, d_ziel });
					}
					else
					{
						// Files moved for earlier rows are returned to uploads, and no further
						// rows are read.
						Transaction.Current.Rollback();
						// schon verschobene Dateien zurück nach uploads, keine weitere Zeile
						foreach (String[] datei in verschoben)
						{
							File.Move(datei[1], datei[0]);
						}
						break;
					}
				}
				reader.Close();
				cmd.Dispose();
				cnn.Close();
			}
		}
    }

    private static bool LiegtInOrdner(String basis, String datei)
    {
        try
        {
            String basisVoll = Path.GetFullPath(basis);
            // The trailing separator stops a sibling folder such as uploads2 from counting as
            // inside uploads.
            if (!basisVoll.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                basisVoll += Path.DirectorySeparatorChar;
            }
            String dateiVoll = Path.GetFullPath(datei);
            return dateiVoll.StartsWith(basisVoll, StringComparison.OrdinalIgnoreCase);
        }
        catch (Exception)
        {
            return false;
        }
    }
};
