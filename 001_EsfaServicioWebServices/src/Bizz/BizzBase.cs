using System;

namespace Cytenor.Application.eSFA.Bizz
{
    /// <summary>
    /// Base of the web services: a WebService over the eSFA database.
    /// </summary>
    public class BizzBase : System.Web.Services.WebService
    {
        private Cytenor.Application.eSFA.Data.DBManager _dbManager;

        /// <summary>The eSFA database of this service instance.</summary>
        public Cytenor.Application.eSFA.Data.DBManager DBManager
        {
            get { return _dbManager ?? (_dbManager = new Cytenor.Application.eSFA.Data.DBManager()); }
        }

        public enum enu_format
        {
            Names,
            Numeric,
            Alfanumerico,
            fmtSTRING
        }

        /// <summary>The value, or the replacement when it is DBNull.</summary>
        protected object check_db_null(object value, string replacement = "")
        {
            return value == DBNull.Value ? replacement : value;
        }

        /// <summary>The value as a SQL literal for INSERT/UPDATE text: a number as it is, anything else quoted; the replacement when null.</summary>
        protected string FormatD(object value, enu_format format, string replacement = "NULL")
        {
            if (value == null || value == DBNull.Value) return replacement;
            if (format == enu_format.Numeric) return DBManager.Formatter.FormatNumeric(value);
            return DBManager.Formatter.FormatString(value);
        }
    }
}
