/*
 * Decides when two DeviceInfo records count as duplicates: they are equal only if all six identity
 * and profile fields match, and the hash is built from the same fields for hashed lookups.
 */
using System.Collections.Generic;

namespace LoRa_IND_DeviceImporter
{
    public class EqComparer : IEqualityComparer<DeviceInfo>
    {
        public bool Equals(DeviceInfo x, DeviceInfo y)
        {
            if (ReferenceEquals(x, y))
            {
                return true;
            }

            // Exactly one null is unequal, and this guard keeps the field reads below off a null
            // reference.
            if (x is null || y is null)
            {
                return false;
            }

            return x.DevEUI == y.DevEUI
                && x.JoinEUI == y.JoinEUI
                && x.AppKey == y.AppKey
                && x.Class == y.Class
                && x.DeviceProfile == y.DeviceProfile
                && x.NetworkProfile == y.NetworkProfile;
        }

        public int GetHashCode(DeviceInfo obj)
        {
            // A null field adds 0 to the hash.
            int hashDevEUI = obj.DevEUI == null ? 0 : obj.DevEUI.GetHashCode();
            int hashJoinEUI = obj.JoinEUI == null ? 0 : obj.JoinEUI.GetHashCode();
            int hashAppKey = obj.AppKey == null ? 0 : obj.AppKey.GetHashCode();
            int hashClass = obj.Class == null ? 0 : obj.Class.GetHashCode();
            int hashDeviceProfile = obj.DeviceProfile == null ? 0 : obj.DeviceProfile.GetHashCode();
            int hashNetworkProfile = obj.NetworkProfile == null ? 0 : obj.NetworkProfile.GetHashCode();
            // Keep these six fields in step with Equals, or equal records could hash apart.
            return hashDevEUI + hashJoinEUI + hashAppKey + hashClass + hashDeviceProfile + hashNetworkProfile;
        }
    }
}
