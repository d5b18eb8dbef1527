// Stand-in for Microsoft.Practices.EnterpriseLibrary.Data (Enterprise Library Data), which no package
// registry serves here. It holds only the members the web site's CGlobal (005) calls, and runs the SQL
// through System.Data.SqlClient for real: DatabaseFactory.CreateDatabase() takes the connection string
// named by <dataConfiguration defaultDatabase="..."/> in the application's configuration.
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

namespace Microsoft.Practices.EnterpriseLibrary.Data
{
    public abstract class Database
    {
        private readonly string connectionString;

        protected Database(string connectionString)
        {
            this.connectionString = connectionString;
        }

        public DbCommand GetSqlStringCommand(string query)
        {
            return new SqlCommand(query) { CommandType = CommandType.Text };
        }

        public void AddInParameter(DbCommand command, string name, DbType dbType, object value)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = name;
            parameter.DbType = dbType;
            parameter.Direction = ParameterDirection.Input;
            parameter.Value = value ?? DBNull.Value;
            command.Parameters.Add(parameter);
        }

        public DataSet ExecuteDataSet(DbCommand command)
        {
            var dataSet = new DataSet();
            using (var connection = new SqlConnection(connectionString))
            {
                connection.Open();
                command.Connection = connection;
                using (var adapter = new SqlDataAdapter((SqlCommand)command))
                {
                    adapter.Fill(dataSet);
                }
                command.Connection = null;
            }
            return dataSet;
        }
    }

    public static class DatabaseFactory
    {
        public static Database CreateDatabase()
        {
            var settings = (Configuration.DatabaseSettings)ConfigurationManager.GetSection("dataConfiguration");
            if (settings == null || string.IsNullOrEmpty(settings.DefaultDatabase))
                throw new ConfigurationErrorsException("No dataConfiguration defaultDatabase is configured.");
            ConnectionStringSettings entry = ConfigurationManager.ConnectionStrings[settings.DefaultDatabase];
            if (entry == null)
                throw new ConfigurationErrorsException("Connection string '" + settings.DefaultDatabase + "' is not configured.");
            return new Sql.SqlDatabase(entry.ConnectionString);
        }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Data.Sql
{
    public class SqlDatabase : Database
    {
        public SqlDatabase(string connectionString) : base(connectionString)
        {
        }
    }
}

namespace Microsoft.Practices.EnterpriseLibrary.Data.Configuration
{
    // The <dataConfiguration defaultDatabase="name"/> section of Web.config.
    public class DatabaseSettings : ConfigurationSection
    {
        [ConfigurationProperty("defaultDatabase")]
        public string DefaultDatabase
        {
            get { return (string)this["defaultDatabase"]; }
        }
    }
}
