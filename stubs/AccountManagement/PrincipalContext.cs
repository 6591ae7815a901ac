// Stand-in for the Active Directory sign-in service (System.DirectoryServices.AccountManagement
// is not part of Mono). No directory is contacted: ValidateCredentials accepts only the users
// that the web site's appSetting "ADUsers" names, in the form "user:password;user2:password2",
// on an exact (case-sensitive) match of both user name and password. Nothing else passes.
using System.Configuration;

namespace System.DirectoryServices.AccountManagement
{
    public enum ContextType
    {
        Machine = 0,
        Domain = 1,
        ApplicationDirectory = 2
    }

    [Flags]
    public enum ContextOptions
    {
        Negotiate = 1,
        SimpleBind = 2,
        SecureSocketLayer = 4,
        Signing = 8,
        Sealing = 16,
        ServerBind = 32
    }

    public class PrincipalContext : IDisposable
    {
        private readonly ContextType _contextType;
        private readonly string _name;

        /// <summary>name is the domain (or machine) the real service would bind to; unused here.</summary>
        public PrincipalContext(ContextType contextType, string name)
        {
            _contextType = contextType;
            _name = name;
        }

        /// <summary>
        /// True only when userName and password exactly match one "user:password" pair of the
        /// appSetting "ADUsers"; false for anything else (no setting, empty values, no match).
        /// </summary>
        public bool ValidateCredentials(string userName, string password, ContextOptions options)
        {
            if (string.IsNullOrEmpty(userName) || string.IsNullOrEmpty(password)) return false;
            string users = ConfigurationManager.AppSettings["ADUsers"];
            if (string.IsNullOrEmpty(users)) return false;
            foreach (string pair in users.Split(';'))
            {
                int colon = pair.IndexOf(':');
                if (colon <= 0) continue;
                string user = pair.Substring(0, colon);
                string pass = pair.Substring(colon + 1);
                if (pass.Length == 0) continue;
                if (string.Equals(user, userName, StringComparison.Ordinal) &&
                    string.Equals(pass, password, StringComparison.Ordinal))
                    return true;
            }
            return false;
        }

        public void Dispose()
        {
        }
    }
}
