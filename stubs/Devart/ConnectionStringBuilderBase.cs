// Stand-in for Devart dotConnect (not the vendor's code): the typed access that the MySQL and
// Oracle connection-string builders below share, written from the Visual Basic callers.
using System;
using System.Data.Common;

namespace Devart.Common
{
    public abstract class ConnectionStringBuilderBase : DbConnectionStringBuilder
    {
        protected string GetString(string key) => TryGetValue(key, out var value) ? Convert.ToString(value) : null;

        protected int GetInt(string key) => TryGetValue(key, out var value) ? Convert.ToInt32(value) : 0;

        protected bool GetBool(string key) => TryGetValue(key, out var value) && Convert.ToBoolean(value);

        /// <summary>
        /// The licence key is carried in the connection string as given; no decision is made on it.
        /// </summary>
        public string LicenseKey { get => GetString("License Key"); set => this["License Key"] = value; }
    }
}
