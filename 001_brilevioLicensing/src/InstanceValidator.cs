/*
 * Supplies an extension method that maps an instance identity and a web service license instance
 * identifier to an InstanceValidity.
 */
using System;
using System.Threading.Tasks;

namespace brilevio.Licensing
{
    internal static class InstanceValidator
    {
        internal static async Task<InstanceValidity> Validate(this InstanceIdentity thisInstance, WebServiceClient.LicenseInstanceIdentifier otherInstance)
        {
            // Neither argument is read: every call yields IsValid false with
            // InconsistentRegistration, both grace flags false, and local DateTime.Now as
            // GracePeriodExpiration.
            return await Task.FromResult(new InstanceValidity()
            {
                InvalidReason = InvalidReason.InconsistentRegistration
                ,IsValid = false
                ,GracePeriodExpiration = DateTime.Now
                ,IsInUnregisteredGracePeriod = false
                ,IsInValidationFailureGracePeriod = false
            });
        }
    }
}
