/*
 * Declares managed mirrors of Win32 access-control constants, enums and structs that describe
 * explicit access entries and the trustees they apply to. EXPLICIT_ACCESS embeds a TRUSTEE by
 * value, and both use sequential layout so their fields line up with the native structs when
 * passed to native ACL functions. No methods live here; other code fills these values and hands
 * them to native calls.
 */
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Microsoft.Win32.SafeHandles;

namespace CyriLio
{
    [SupportedOSPlatform("windows")]
    public static class AccCtrl
    {
        /// <summary>
        /// Values for EXPLICIT_ACCESS.grfInheritance; 0x3 is simply 0x1 | 0x2, so objects and
        /// containers both inherit.
        /// </summary>
        public const uint NO_INHERITANCE = 0x0;
        public const uint SUB_OBJECTS_ONLY_INHERIT = 0x1;
        public const uint SUB_CONTAINERS_ONLY_INHERIT = 0x2;
        public const uint SUB_CONTAINERS_AND_OBJECTS_INHERIT = 0x3;
        public const uint INHERIT_NO_PROPAGATE = 0x4;
        public const uint INHERIT_ONLY = 0x8;

        /// <summary>
        /// ACE header flag bits, which are a separate set from the grfInheritance values above.
        /// </summary>
        public const uint OBJECT_INHERIT_ACE = 0x1;
        public const uint CONTAINER_INHERIT_ACE = 0x2;
        public const uint NO_PROPAGATE_INHERIT_ACE = 0x4;
        public const uint INHERIT_ONLY_ACE = 0x8;
        public const uint INHERITED_ACE = 0x10;
        /// <summary>
        /// Mask of all five ACE flags: 0x1 | 0x2 | 0x4 | 0x8 | 0x10 = 0x1F.
        /// </summary>
        public const uint VALID_INHERIT_FLAGS = 0x1F;

        /// <summary>
        /// Members take implicit values from 0 upward in order, so GRANT_ACCESS is 1 and
        /// SET_AUDIT_FAILURE is 6; reordering would change the values sent to native code.
        /// </summary>
        public enum ACCESS_MODE
        {
            NOT_USED_ACCESS = 0,
            GRANT_ACCESS,
            SET_ACCESS,
            DENY_ACCESS,
            REVOKE_ACCESS,
            SET_AUDIT_SUCCESS,
            SET_AUDIT_FAILURE
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct EXPLICIT_ACCESS
        {
            public uint grfAccessPermissions;
            public ACCESS_MODE grfAccessMode;
            public uint grfInheritance;
            public TRUSTEE Trustee;
        }

        public enum MULTIPLE_TRUSTEE_OPERATION
        {
            NO_MULTIPLE_TRUSTEE,
            TRUSTEE_IS_IMPERSONATE,
        }

        /// <summary>
        /// Marked unsafe because both pointers are raw void*; what ptstrName points at depends on
        /// TrusteeForm, for example a SID for TRUSTEE_IS_SID or a string for TRUSTEE_IS_NAME.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public unsafe struct TRUSTEE
        {
            public void* pMultipleTrustee;
            public MULTIPLE_TRUSTEE_OPERATION MultipleTrusteeOperation;
            public TRUSTEE_FORM TrusteeForm;
            public TRUSTEE_TYPE TrusteeType;
            public void* ptstrName;
        }

        /// <summary>
        /// Implicit numbering from 0 must match native values, so TRUSTEE_IS_SID is 0 and
        /// TRUSTEE_IS_NAME is 1.
        /// </summary>
        public enum TRUSTEE_FORM
        {
            TRUSTEE_IS_SID,
            TRUSTEE_IS_NAME,
            TRUSTEE_BAD_FORM,
            TRUSTEE_IS_OBJECTS_AND_SID,
            TRUSTEE_IS_OBJECTS_AND_NAME,
        }

        public enum TRUSTEE_TYPE
        {
            TRUSTEE_IS_UNKNOWN,
            TRUSTEE_IS_USER,
            TRUSTEE_IS_GROUP,
            TRUSTEE_IS_DOMAIN,
            TRUSTEE_IS_ALIAS,
            TRUSTEE_IS_WELL_KNOWN_GROUP,
            TRUSTEE_IS_DELETED,
            TRUSTEE_IS_INVALID,
            TRUSTEE_IS_COMPUTER,
        }
    }
}
