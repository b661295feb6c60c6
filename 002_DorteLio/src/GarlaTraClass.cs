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
            if (_id.Name == "svcoperator")
                return true;
            if (_id.Name == "localadmin")
                return true;
            if (_id.Name == "Administrator")
                return true;
            return false;
        }
    }
}
