/*
 * Wraps one shared MySQL connection that runs raw SQL text and turns product query rows into JSON.
 * Callers get the shared object from Instance, which stores connection settings on it. IsConnect
 * opens the connection lazily. executeInsUpd and executeSelect run the SQL and then call Close,
 * which nulls the connection so the next call reopens it.
 */
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;
using System;
using System.Net;
using System.Web;

namespace Websites.Negocio
{
    public class RNMySQL
    {
        /// <summary>
        /// The only instance, created on first use and returned by both Instance overloads, so
        /// settings written by one caller are seen by all.
        /// </summary>
        private static RNMySQL _instance;

        /// <summary>
        /// Every call overwrites the settings with the configured server and password plus a fixed
        /// database name and user.
        /// </summary>
        public static RNMySQL Instance()
        {
            if (_instance == null)
                _instance = new RNMySQL();

            _instance.Server = System.Configuration.ConfigurationManager.AppSettings["MySQLServer"];
            _instance.DatabaseName = "dbtienda1";
            _instance.UserName = "usuario_db";
            _instance.Password = System.Configuration.ConfigurationManager.AppSettings["MySQLPassword"];
            return _instance;
        }

        /// <summary>
        /// The settings take effect only when a connection is next opened, because IsConnect reuses
        /// an existing one.
        /// </summary>
        public static RNMySQL Instance(string ip, string dbname, string user, string pass)
        {
            if (_instance == null)
                _instance = new RNMySQL();

            _instance.Server = ip;
            _instance.DatabaseName = dbname;
            _instance.UserName = user;
            _instance.Password = pass;
            return _instance;
        }

        private RNMySQL()
        {

        }

        public String Server { get; set; }
        public String DatabaseName { get; set; }
        public String UserName { get; set; }        
        public String Password { get; set; }

        /// <summary>
        /// Null means no open connection; IsConnect opens one when null and Close sets it back to
        /// null.
        /// </summary>
        private MySqlConnection Connection { get; set; }

        public bool IsConnect()
        {
            if (Connection == null)
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

                // With no database name it returns false and leaves Connection null.
                if (String.IsNullOrEmpty(DatabaseName))
                    return false;

                string connstring = string.Format("Server={0};Uid={2};Database={1};password={3};Port=3306;SslMode=Preferred;", Server, DatabaseName, UserName, Password);
                Connection = new MySqlConnection(connstring);
                Connection.Open();

                // The logged text omits the password.
                Trace.we7Trace.GetInstance.escribir(1, "Conexion Abierta MYSQL", string.Format("Server={0};Uid={2};Database={1};Port=3306;SslMode=Preferred;", Server, DatabaseName, UserName));
            }
            return true;
        }

        public bool executeInsUpd(string sqlQuery)
        {
            // Clearing the reference makes IsConnect build a new connection from the current
            // settings.
            Connection = null;
            IsConnect();

            MySqlCommand cmd = new MySqlCommand(sqlQuery, Connection);

            MySqlDataReader reader = cmd.ExecuteReader();

            Close();
            // Returns true whenever ExecuteReader does not throw; affected rows are not reported.
            return true;
        }

        public JObject executeSelect(string slqQuery)
        {
            Trace.we7Trace.GetInstance.escribir(1, "executeSelect", "Entro");
            IsConnect();


            MySqlCommand cmd = new MySqlCommand(slqQuery, Connection);



            MySqlDataReader reader = cmd.ExecuteReader();

            JObject products = new JObject();

            try
            {
            // Each row becomes an object keyed by column 0, with columns 1 to 10 read by position.
            // The query must return at least 11 columns in this order, and a repeated key makes
            // JObject.Add throw.
            while (reader.Read())
            {
                dynamic jsonObject = new JObject();
                jsonObject.nombre = reader.GetString(1);
                jsonObject.SKU = reader.GetString(2);
                jsonObject.cantidad = reader.GetString(3);
                jsonObject.regular_price = reader.GetString(4);
                jsonObject.sale_price = reader.GetString(5);
                jsonObject.status = reader.GetString(6);
                jsonObject.fbid = reader.GetString(7);
                jsonObject.post_parent = reader.GetString(8);
                jsonObject.atributo1 = reader.GetString(9);
                jsonObject.atributo2 = reader.GetString(10);
                JProperty jProperty = new JProperty(reader.GetString(0), jsonObject);
                products.Add(jProperty);
            };
            }
            finally
            {
                // Runs even when a read throws, so the reader and connection are closed on errors
                // too.
                reader.Close();
                Close();
            }
            Trace.we7Trace.GetInstance.escribir(1, "executeSelect", "Salió");
            return products;
        }

        public void Close()
        {
            // Throws if Connection is already null, for example when Close is called twice.
            Connection.Close();
            Connection = null;
            Trace.we7Trace.GetInstance.escribir(1, "Conexion cerrada MYSQL", "");
        }
    }
}
