using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using Microsoft.SqlServer.Server;
using System.IO;
using System.Transactions;


public class StoredProcedures
{
	[Microsoft.SqlServer.Server.SqlProcedure]
	public static void sp_ordnerinhalt (SqlString pfad)
	{
		/*
		** Gibt alle Dateien im angegebenen Ordner in einer Spalte zurück
		*/
		
		// Einrichten der Spaltenmöglichkeit
		SqlMetaData m1 = new SqlMetaData("objektname", SqlDbType.NVarChar, 255);
		SqlDataRecord r = new SqlDataRecord(new SqlMetaData[]{m1});
		// Ordnerpfad einrichten
		DirectoryInfo verzeichnis = new DirectoryInfo(pfad.ToString());
		
		// Im Exzess Anweisung an Client zum Lesen vorbereiten
		SqlContext.Pipe.SendResultsStart(r);		
		
		// Nur wenn Ordner existiert kann es weitergehen
		if(verzeichnis.Exists)
		{
			// Für jede gefundene Datei die Spaltenwerte einstellen und an Client zurücksenden
			foreach( FileInfo objekt in verzeichnis.GetFiles() )
			{
				r.SetValue(0,objekt.Name);
				SqlContext.Pipe.SendResultsRow(r);
			}
		}
		// Im Exzess Übertragung an Client beenden
		SqlContext.Pipe.SendResultsEnd();

	}


	[Microsoft.SqlServer.Server.SqlProcedure]
	public static void sp_ordnerinhalt2 (SqlString pfad)
	{
		/*
		** Gibt alle Objekte (Ordner oder Dateien) im angegebenen Ordner in drei Spalten zurück.
		** Die dritte Spalte gibt an, ob es sich um einen Ordner (1) oder eine Datei (0) handelt
		*/
		
		// Einrichten der drei Spalten
		SqlMetaData m1 = new SqlMetaData("objektname", SqlDbType.NVarChar, 255);
		SqlMetaData m2 = new SqlMetaData("groesse", SqlDbType.BigInt);
		SqlMetaData m3 = new SqlMetaData("ist_ordner", SqlDbType.Bit);
		SqlDataRecord r = new SqlDataRecord(new SqlMetaData[]{m1,m2,m3});
		
		// Ordnerpfad einrichten
		DirectoryInfo verzeichnis = new DirectoryInfo(pfad.ToString());
		
		// Im Exzess Anweisung an Client zum Lesen vorbereiten
		SqlContext.Pipe.SendResultsStart(r);		
		
		// Nur wenn Ordner existiert kann es weitergehen
		if(verzeichnis.Exists)
		{
			// Erst alle Dateien auflisten
			r.SetValue(2,(SqlBoolean)false);
			// Für jede gefundene Datei die Spaltenwerte einstellen und an Client zurücksenden
			foreach( FileInfo objekt in verzeichnis.GetFiles() )
			{
				r.SetValue(0,objekt.Name);
				r.SetValue(1,(SqlInt64)objekt.Length);
				SqlContext.Pipe.SendResultsRow(r);
			}
			
			// Anschließend dann erst alle Ordner
			r.SetValue(1, System.DBNull.Value); // Eine Einstellung SetValue(,null) würde zu einem Fehleraufruf führen!
			r.SetValue(2,(SqlBoolean)true);
			foreach( DirectoryInfo objekt in verzeichnis.GetDirectories() )
			{
				r.SetValue(0,objekt.Name);
				SqlContext.Pipe.SendResultsRow(r);
			}
		}
		// Im Exzess Übertragung an Client beenden
		SqlContext.Pipe.SendResultsEnd();
	}


	[Microsoft.SqlServer.Server.SqlProcedure]
	public static void sp_ordnerinhalt3 (SqlString pfad, SqlBoolean dateien, SqlBoolean ordner)
	{
		/*
			Neue Version der vorigen Funktion
			Hier kann selbst bestimmt werden, ob nur dateien.
			ordner oder dateien und ordner angezeigt werden sollen.
			Parameter (Boolean): 0 = nicht zeigen 1 = zeigen
		*/
	
		// Einrichten der drei Spalten
		SqlMetaData m1 = new SqlMetaData("objektname", SqlDbType.NVarChar, 255);
		SqlMetaData m2 = new SqlMetaData("groesse", SqlDbType.BigInt);
		SqlMetaData m3 = new SqlMetaData("ist_ordner", SqlDbType.Bit);
		SqlDataRecord r = new SqlDataRecord(new SqlMetaData[]{m1,m2,m3});
		
		// Ordnerpfad einrichten
		DirectoryInfo verzeichnis = new DirectoryInfo(pfad.ToString());
		
		// Im Exzess Anweisung an Client zum Lesen vorbereiten
		SqlContext.Pipe.SendResultsStart(r);		
		
		// Nur wenn Ordner existiert kann es weitergehen
		if(verzeichnis.Exists)
		{
			// Erst alle Dateien auflisten falls dateien gewählt ist
			if(dateien==true)
			{
				r.SetValue(2,(SqlBoolean)false);
				// Für jede gefundene Datei die Spaltenwerte einstellen und an Client zurücksenden
				foreach( FileInfo objekt in verzeichnis.GetFiles() )
				{
					r.SetValue(0,objekt.Name);
					r.SetValue(1,(SqlInt64)objekt.Length);
					SqlContext.Pipe.SendResultsRow(r);
				}
			}
			
			// Anschließend dann erst alle Ordner falls ordner gewählt ist
			if(ordner==true)
			{
				r.SetValue(1, System.DBNull.Value); // Eine Einstellung SetValue(,null) würde zu einem Fehleraufruf führen!
				r.SetValue(2,(SqlBoolean)true);
				foreach( DirectoryInfo objekt in verzeichnis.GetDirectories() )
				{
					r.SetValue(0,objekt.Name);
					SqlContext.Pipe.SendResultsRow(r);
				}
			}
		}
		// Im Exzess Übertragung an Client beenden
		SqlContext.Pipe.SendResultsEnd();
	}
}
