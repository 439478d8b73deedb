using Xunit;
using static ElvaVo.MELRADEXEnums;

namespace ElvaVo.Tests {
    /// <summary>
    /// The security library writes default security records with PermissionGrantedFlags.User and
    /// EffectiveRights reads the same Permissions field as PermissionGroupFlags, granting what the
    /// grant bits say less what the deny bits say.
    /// </summary>
    public class PermissionFlagsTests {
        private const PermissionGroupFlags DenyBits = PermissionGroupFlags.EditRunDeny | PermissionGroupFlags.GrantAddDelDeny
            | PermissionGroupFlags.InhEditRunDeny | PermissionGroupFlags.InhGrantAddDelDeny
            | PermissionGroupFlags.AlterRightsDeny | PermissionGroupFlags.AlterRightsInhDeny;

        [Fact]
        public void DefaultRecordReadAsGroupGrantsTheObjectRightsAndDeniesNone() {
            var group = (PermissionGroupFlags)(int)PermissionGrantedFlags.User;

            Assert.Equal(PermissionGroupFlags.None, group & DenyBits);
            Assert.Equal(PermissionGroupFlags.EditRun | PermissionGroupFlags.GrantAddDel | PermissionGroupFlags.InhEditRun
                         | PermissionGroupFlags.InhGrantAddDel,
                         group & (PermissionGroupFlags.EditRun | PermissionGroupFlags.GrantAddDel | PermissionGroupFlags.InhEditRun
                                  | PermissionGroupFlags.InhGrantAddDel | PermissionGroupFlags.AlterRights | PermissionGroupFlags.AlterRightsInh));
            // Whoever may add or delete is given User, and may then see and update the object.
            Assert.NotEqual(PermissionGrantedFlags.None, PermissionGrantedFlags.User & PermissionGrantedFlags.Read);
            Assert.NotEqual(PermissionGrantedFlags.None, PermissionGrantedFlags.User & PermissionGrantedFlags.EditRun);
        }

        [Fact]
        public void NoDenyBitReadsAsAGrantedRight() {
            var stored = (PermissionGrantedFlags)(int)DenyBits;

            Assert.Equal(PermissionGrantedFlags.None, stored & PermissionGrantedFlags.FullControl);
        }
    }
}
