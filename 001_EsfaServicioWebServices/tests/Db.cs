/*
 * Runs SQL text against the esfa database for the tests and makes short random ids that keep one
 * test's rows apart from another's. Each call opens its own connection on the port taken from
 * TDS_PORT.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace EsfaServicio.Tests
{
    /// <summary>Sets up and reads test data in the SQL Server stand-in the site uses.</summary>
    static class Db
    {
        /// <summary>
        /// Without TDS_PORT the port is 14330. Pooling is off, so disposing a connection closes it
        /// and no connection is reused between calls.
        /// </summary>
        public static string ConnectionString =>
            "Data Source=127.0.0.1," + (Environment.GetEnvironmentVariable("TDS_PORT") ?? "14330") +
            ";Initial Catalog=esfa;User ID=esfa;Password=esfa;Pooling=false";

        /// <summary>
        /// Returns the row count ExecuteNonQuery reports for the statement.
        /// </summary>
        public static int Exec(string sql)
        {
            using (var cn = new SqlConnection(ConnectionString))
            using (var cmd = new SqlCommand(sql, cn))
            {
                cn.Open();
                return cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns the first column of the first row, as ExecuteScalar gives it.
        /// </summary>
        public static object Scalar(string sql)
        {
            using (var cn = new SqlConnection(ConnectionString))
            using (var cmd = new SqlCommand(sql, cn))
            {
                cn.Open();
                return cmd.ExecuteScalar();
            }
        }

        public static DataTable Table(string sql)
        {
            var dt = new DataTable();
            // The adapter opens and closes the connection itself, so no Open call is needed here.
            using (var da = new SqlDataAdapter(sql, ConnectionString)) da.Fill(dt);
            return dt;
        }

        /// <summary>A fresh id, so that each test works on its own rows.</summary>
        public static string NewId(string prefix) => prefix + Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant();
    }
}
