// Stand-in for System.DirectoryServices.AccountManagement (Mono has no such assembly).
// It is a directory that no domain serves: a Domain or ApplicationDirectory context cannot be
// reached (PrincipalServerDownException, as when no domain controller answers), and a Machine
// context holds no users or groups and takes no writes. The callers then take their own
// no-domain path (Environment.UserName, the offline group list, DomainNotAccessibleException).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;

namespace System.DirectoryServices.AccountManagement
{
    /// <summary>
    /// Imitates the account-management types over an empty store: lookups and searches find
    /// nothing, group lists come back empty, and each call that would save, delete or change an
    /// account throws PrincipalOperationException. Only GroupPrincipal.Members holds data, kept in
    /// memory, and IsMemberOf reads that list.
    /// </summary>
    public enum ContextType { Machine = 0, Domain = 1, ApplicationDirectory = 2 }

    [Flags]
    public enum ContextOptions { Negotiate = 1, SimpleBind = 2, SecureSocketLayer = 4, Signing = 8, Sealing = 16, ServerBind = 32 }

    public enum GroupScope { Local = 0, Global = 1, Universal = 2 }

    public enum IdentityType { SamAccountName = 0, Name = 1, UserPrincipalName = 2, DistinguishedName = 3, Sid = 4, Guid = 5 }

    public class PrincipalException : SystemException
    {
        public PrincipalException() { }
        public PrincipalException(string message) : base(message) { }
    }

    public class PrincipalServerDownException : PrincipalException
    {
        public PrincipalServerDownException(string message) : base(message) { }
    }

    public class PrincipalOperationException : PrincipalException
    {
        public PrincipalOperationException(string message) : base(message) { }
    }

    public class PrincipalContext : IDisposable
    {
        public PrincipalContext(ContextType contextType) : this(contextType, null, null, ContextOptions.Negotiate, null, null) { }
        public PrincipalContext(ContextType contextType, string name) : this(contextType, name, null, ContextOptions.Negotiate, null, null) { }
        public PrincipalContext(ContextType contextType, string name, string container) : this(contextType, name, container, ContextOptions.Negotiate, null, null) { }
        public PrincipalContext(ContextType contextType, string name, string container, ContextOptions options) : this(contextType, name, container, options, null, null) { }
        public PrincipalContext(ContextType contextType, string name, string container, string userName, string password) : this(contextType, name, container, ContextOptions.Negotiate, userName, password) { }

        public PrincipalContext(ContextType contextType, string name, string container, ContextOptions options, string userName, string password)
        {
            if (contextType != ContextType.Machine)
                throw new PrincipalServerDownException("The server could not be contacted: no domain serves this machine.");
            ContextType = contextType;
        }

        public ContextType ContextType { get; }

        // The local store holds no accounts, so no credentials are valid against it.
        public bool ValidateCredentials(string userName, string password) => false;

        public void Dispose() { }
    }

    public class PrincipalSearchResult<T> : IEnumerable<T>, IDisposable
    {
        private readonly List<T> _items;
        internal PrincipalSearchResult(IEnumerable<T> items) { _items = new List<T>(items); }
        public IEnumerator<T> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();
        public void Dispose() { }
    }

    public abstract class Principal : IDisposable
    {
        protected Principal() { }

        protected PrincipalContext Context { get; set; }
        public string Name { get; set; }
        public string SamAccountName { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string UserPrincipalName { get; set; }
        public string DistinguishedName { get; internal set; }
        public SecurityIdentifier Sid { get; internal set; }

        // The context holds no principal, so none is a member of any group.
        public PrincipalSearchResult<Principal> GetGroups() => new PrincipalSearchResult<Principal>(Enumerable.Empty<Principal>());
        public PrincipalSearchResult<Principal> GetGroups(PrincipalContext contextToQuery) => GetGroups();
        /// <summary>
        /// Reads only the group's in-memory Members list, and gives false for a null group, where
        /// the library throws ArgumentNullException.
        /// </summary>
        public bool IsMemberOf(GroupPrincipal group) => group != null && group.Members.Contains(this);
        public bool IsMemberOf(PrincipalContext context, IdentityType identityType, string identityValue) => false;

        public void Save() => throw NoStore();
        public void Delete() => throw NoStore();

        // The directory object behind the principal; there is no LDAP server to bind it to.
        public object GetUnderlyingObject() => new DirectoryEntry();

        public static Principal FindByIdentity(PrincipalContext context, string identityValue) => null;
        public static Principal FindByIdentity(PrincipalContext context, IdentityType identityType, string identityValue) => null;

        internal static Exception NoStore() => new PrincipalOperationException("No directory store serves this context: the account cannot be changed.");

        public override string ToString() => Name;
        public void Dispose() { }
    }

    public abstract class AuthenticablePrincipal : Principal
    {
        public bool? Enabled { get; set; }
        public DateTime? AccountExpirationDate { get; set; }
        public DateTime? LastLogon { get; internal set; }
        public bool IsAccountLockedOut() => false;
        public void UnlockAccount() => throw NoStore();
        public void SetPassword(string newPassword) => throw NoStore();
        public void ExpirePasswordNow() => throw NoStore();
    }

    public class UserPrincipal : AuthenticablePrincipal
    {
        public UserPrincipal(PrincipalContext context)
        {
            Context = context ?? throw new ArgumentException("A context is needed.", nameof(context));
        }

        /// <summary>
        /// The password is ignored in this stub, unlike the library, which sets it on the new
        /// principal.
        /// </summary>
        public UserPrincipal(PrincipalContext context, string samAccountName, string password, bool enabled) : this(context)
        {
            SamAccountName = samAccountName;
            Name = samAccountName;
            Enabled = enabled;
        }

        public string GivenName { get; set; }
        public string MiddleName { get; set; }
        public string Surname { get; set; }
        public string EmailAddress { get; set; }
        public string EmployeeId { get; set; }
        public string VoiceTelephoneNumber { get; set; }

        // The current user has no directory account here.
        public static UserPrincipal Current => throw new PrincipalServerDownException("The server could not be contacted: no domain serves the current user.");

        public PrincipalSearchResult<Principal> GetAuthorizationGroups() => GetGroups();

        public static new UserPrincipal FindByIdentity(PrincipalContext context, string identityValue) => null;
        public static new UserPrincipal FindByIdentity(PrincipalContext context, IdentityType identityType, string identityValue) => null;
    }

    public class GroupPrincipal : Principal
    {
        public GroupPrincipal(PrincipalContext context)
        {
            Context = context ?? throw new ArgumentException("A context is needed.", nameof(context));
            Members = new PrincipalCollection();
        }

        public GroupPrincipal(PrincipalContext context, string samAccountName) : this(context)
        {
            SamAccountName = samAccountName;
            Name = samAccountName;
        }

        public GroupScope? GroupScope { get; set; }
        public bool? IsSecurityGroup { get; set; }
        public PrincipalCollection Members { get; }

        public PrincipalSearchResult<Principal> GetMembers() => GetMembers(false);
        /// <summary>
        /// The recursive argument is ignored: the library expands nested groups, while this stub
        /// returns the direct Members list as it stands.
        /// </summary>
        public PrincipalSearchResult<Principal> GetMembers(bool recursive) => new PrincipalSearchResult<Principal>(Members);

        public static new GroupPrincipal FindByIdentity(PrincipalContext context, string identityValue) => null;
        public static new GroupPrincipal FindByIdentity(PrincipalContext context, IdentityType identityType, string identityValue) => null;
    }

    public class PrincipalCollection : ICollection<Principal>
    {
        private readonly List<Principal> _items = new List<Principal>();
        public int Count => _items.Count;
        public bool IsReadOnly => false;
        /// <summary>
        /// A duplicate is skipped silently in this stub; the library throws
        /// PrincipalExistsException.
        /// </summary>
        public void Add(Principal principal) { if (!Contains(principal)) _items.Add(principal); }
        public void Clear() => _items.Clear();
        public bool Contains(Principal principal) => _items.Contains(principal);
        public void CopyTo(Principal[] array, int index) => _items.CopyTo(array, index);
        public bool Remove(Principal principal) => _items.Remove(principal);
        public IEnumerator<Principal> GetEnumerator() => _items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _items.GetEnumerator();
    }

    public class PrincipalSearcher : IDisposable
    {
        public PrincipalSearcher(Principal queryFilter) { QueryFilter = queryFilter; }

        public Principal QueryFilter { get; set; }

        // The context's store is empty: nothing matches the filter.
        public PrincipalSearchResult<Principal> FindAll() => new PrincipalSearchResult<Principal>(Enumerable.Empty<Principal>());
        public Principal FindOne() => FindAll().FirstOrDefault();

        public void Dispose() { }
    }
}
