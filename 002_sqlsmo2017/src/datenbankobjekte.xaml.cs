/*
 * Reads the databases of one SQL Server instance through SMO into the lib_db list. When a database
 * is picked there, tv_objekte is filled with that database's tables, views and stored procedures,
 * each with its columns or parameters and their data types. One ServerConnection field is
 * configured in smo_initialisieren and then passed to both readers, and each read builds its own
 * Server object from it. Selection changes in the list drive the tree refresh.
 */
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;

using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace sql_smo_2017
{
    /// <summary>
    /// Interaktionslogik für datenbankobjekte.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Shared connection settings for every read. They must be set in smo_initialisieren before
        /// any Server object is built from them.
        /// </summary>
        ServerConnection server_conn = new ServerConnection();

        public MainWindow()
        {
            InitializeComponent();
            // This call must come after InitializeComponent, because reading the database names
            // writes into lib_db, which exists only once the XAML is loaded.
            smo_initialisieren();
        }
        private void smo_initialisieren()
        {
            server_conn.ServerInstance = "dbserver.example";
            // Uses Windows authentication of the current user rather than a SQL login.
            server_conn.LoginSecure = true;
            datenbanken_einlesen(server_conn);
        }
        private void datenbanken_einlesen(ServerConnection srvconn)
        {
            Microsoft.SqlServer.Management.Smo.Server server = new Microsoft.SqlServer.Management.Smo.Server(srvconn);
            string szBank = null;
            // Clearing first keeps a repeated call from adding the same names twice.
            lib_db.Items.Clear();
            foreach (Microsoft.SqlServer.Management.Smo.Database db in server.Databases)
            {
                szBank = db.Name; lib_db.Items.Add(szBank);
            }           
        }
        private void tabellen_einlesen(ServerConnection srvconn, string dbname)
        {
            Microsoft.SqlServer.Management.Smo.Server server = new Microsoft.SqlServer.Management.Smo.Server(srvconn);
            Microsoft.SqlServer.Management.Smo.Database srvdb = server.Databases[dbname];
            string szTab = null; string szCol = null; string szType = null; string szView = null; string szSp = null; string szSpPar = null;
            // The tree is rebuilt from scratch on each selection. It gets three top nodes in a
            // fixed order: tables, views, procedures.
            tv_objekte.Items.Clear();
            TreeViewItem tb_tab = new TreeViewItem();
            tb_tab.Header = "Tabellen";
            tv_objekte.Items.Add(tb_tab);
            
            foreach (Microsoft.SqlServer.Management.Smo.Table srvtab in srvdb.Tables)
            {
                szTab = srvtab.Name; TreeViewItem tvi_tab = new TreeViewItem(); tvi_tab.Header = szTab; tb_tab.Items.Add(tvi_tab);
                foreach (Microsoft.SqlServer.Management.Smo.Column srvcol in srvtab.Columns)
                {
                    // Each column node shows as "name (type)"; for example, a column Id of type
                    // int appears as "Id (int)".
                    szCol = srvcol.Name; szType = srvcol.DataType.ToString();
                    TreeViewItem tvi_col = new TreeViewItem(); tvi_col.Header = szCol + " (" + szType + ")"; tvi_tab.Items.Add(tvi_col);
                }
            }
            TreeViewItem tb_views = new TreeViewItem();
            tb_views.Header = "Sichten";
            tv_objekte.Items.Add(tb_views);
            foreach (Microsoft.SqlServer.Management.Smo.View srvview in srvdb.Views)
            {
                // Leaves out views in the INFORMATION_SCHEMA and sys schemas, so only the
                // remaining views get tree nodes.
                if (srvview.Schema != "INFORMATION_SCHEMA" & srvview.Schema != "sys")
                {
                    szView = srvview.Name;
                    TreeViewItem tvi_view = new TreeViewItem(); tvi_view.Header = szView; tb_views.Items.Add(tvi_view);
                    foreach (Microsoft.SqlServer.Management.Smo.Column srvviewcol in srvview.Columns)
                    {
                        szCol = srvviewcol.Name; szType = srvviewcol.DataType.ToString();
                        TreeViewItem tvi_viewcol = new TreeViewItem(); tvi_viewcol.Header = szCol + " (" + szType + ")"; tvi_view.Items.Add(tvi_viewcol);
                    }
                }
            }
            TreeViewItem tb_sp = new TreeViewItem();
            tb_sp.Header = "Prozeduren";
            tv_objekte.Items.Add(tb_sp);
            foreach (Microsoft.SqlServer.Management.Smo.StoredProcedure srvsp in srvdb.StoredProcedures)
            {
                szSp = srvsp.Name;
                // Only the sys schema is excluded for procedures, while tables above are listed
                // with no schema filter at all.
                if (srvsp.Schema != "sys")
                {
                    TreeViewItem tvi_sp = new TreeViewItem(); tvi_sp.Header = szSp; tb_sp.Items.Add(tvi_sp);
                    foreach (Microsoft.SqlServer.Management.Smo.Parameter srvsppar in srvsp.Parameters)
                    {
                        szSpPar = srvsppar.Name; szType = srvsppar.DataType.ToString();
                        TreeViewItem tvi_sppar = new TreeViewItem(); tvi_sppar.Header = szSpPar + " (" + szType + ")"; tvi_sp.Items.Add(tvi_sppar);
                    }
                }
            }
        }
        private void lib_db_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectedItem becomes null when the list is cleared or the selection removed; then
            // there is no database to read.
            if (lib_db.SelectedItem != null)
            {
                // Convert.ToString turns the selected list entry, which was added as a string,
                // back into the database name.
                tabellen_einlesen(server_conn, Convert.ToString(lib_db.SelectedItem));
            }
        }
    }
}
