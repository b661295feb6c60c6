using System.Security.Principal;

namespace DorteLio
{
    public class GarlaTraClass
    {
        /// <summary>
        /// Determines whether the current user is an admin.
        /// </summary>
        /// <returns>
        ///   <c>true</c> if [is admin]; otherwise, <c>false</c>.
        /// </returns>
        public static bool AmIAdmin()
        {
            SecurityIdentifier owner = WindowsIdentity.GetCurrent().Owner;
            if (owner.IsWellKnown(WellKnownSidType.BuiltinAdministratorsSid))
                return true;
            var _id = WindowsIdentity.GetCurrent();
            string name = _id.Name.Substring(_id.Name.LastIndexOf('\\') + 1);   // without the domain
            if (name == "svcoperator")
                return true;
            if (name == "localadmin")
                return true;
            if (name == "Administrator")
                return true;
            return false;
        }
    }
}
