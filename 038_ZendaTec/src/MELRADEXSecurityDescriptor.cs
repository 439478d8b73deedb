/*
 * Holds a CommonSecurityDescriptor together with the flags, security-information mask and path
 * that travel with it. It can compare that descriptor with another one, or render it as readable
 * trace text. CompareSecurity uses SecInfo both as the list of parts to check and as its result.
 * Each of owner, DACL and SACL that it finds equal has its bit cleared, and the call reports
 * equality only when none of those three bits is left. CompareACL matches the explicit ACEs of two
 * ACLs. TraceSecurityDescriptor writes the header, control flags, owner and group, then hands each
 * ACL to TraceACL, which expands every access mask into named rights.
 */
using VelvaTec;
using ElvaVo;
using System;
using System.Linq;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;

namespace ZendaTec
{
    public class MELRADEXSecurityDescriptor
    {
        #region Data Structures

        /// <summary>
        /// Bit flags kept in Flags. MELRADEX_SecurityDescriptor_Flags_FromSimStream and
        /// AFI_SD_SimStream are aliases of MELRADEXSecurFlag_SimStream (0x0002), so testing any of
        /// the three names tests the same bit.
        /// </summary>
        [Flags]
        public enum MELRADEX_SecurityDescriptor_Flags
        {
            None = 0x0000,
            MELRADEXSecurFlag_Compare = 0x0001,
            MELRADEXSecurFlag_SimStream = 0x0002,
            MELRADEXSecurFlag_Backup = 0x004,
            MELRADEXSecurFlag_MELRADEX_SIDNames = 0x0010,
            MELRADEXSecurFlag_MELRADEX_DestSD = 0x0020,
            MELRADEXSecurFlag_Trace = 0x0040,
            MELRADEX_SecurityDescriptor_Flags_FromAlternateDataStream = 0x0080,
            MELRADEX_SecurityDescriptor_Flags_DontAuditSecurity = 0x0100,
            MELRADEX_SecurityDescriptor_Flags_FromSimStream = MELRADEXSecurFlag_SimStream,
            SEC_TARGET_IS_WINDOWS = 0x0200,
            AFI_SD_SimStream = MELRADEXSecurFlag_SimStream,
            AFI_SD_ClearSimStream = 0x0400,
            AFI_SD_ClearACL = 0x0800,
        }

        /// <summary>
        /// The SecFlags bits under the names the agent tests.
        /// </summary>
        [Flags]
        public enum SecurityFlags
        {
            None = 0x0000,
            /// <summary>
            /// Takes its value from the member of the same name in
            /// MELRADEX_SecurityDescriptor_Flags (0x0200), so a cast between the two enums keeps
            /// this bit.
            /// </summary>
            SEC_TARGET_IS_WINDOWS = MELRADEX_SecurityDescriptor_Flags.SEC_TARGET_IS_WINDOWS,
        }

        #endregion Data Structures

        #region Private Members

        private const string ModuleName = "MELRADEXSecurityDescriptor";

        #endregion Private Members

        #region Public Properties

        /// <summary>
        /// Within this class, ErrorCode, NetType and FilePath are only stored and printed by
        /// ToString.
        /// </summary>
        public int ErrorCode { get; set; }
        public MELRADEX_SecurityDescriptor_Flags Flags { get; set; }
        /// <summary>
        /// Chooses which parts CompareSecurity examines. That method also clears the bit of each
        /// part it finds equal, so a second call starts from whatever bits the first call left.
        /// </summary>
        public WinAPIs.SECURITY_INFORMATION SecInfo { get; set; }
        public int NetType { get; set; }
        public MELRADEXPathInfo FilePath { get; set; }
        /// <summary>
        /// May be null; ToString then prints a placeholder sentence instead of the trace.
        /// </summary>
        public CommonSecurityDescriptor SecurityDescriptor { get; set; }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// The property summary is followed by the full descriptor trace with no extra indentation
        /// after line breaks.
        /// </summary>
        public override string ToString()
        {
            string returnString = null;

            returnString = String.Format("Error code={0}, Flags={1}, SecInfo={2}, NetType={3}, FilePath={4}", ErrorCode, Flags, SecInfo, NetType, FilePath) +
                                         "Security Descriptor: " + Environment.NewLine;
            if (SecurityDescriptor == null)
            {
                returnString += "No SecurityDescriptor present. ";
            }
            else
            {
                returnString += TraceSecurityDescriptor(SecurityDescriptor);
            }

            return returnString;
        }

        /// <summary>
        /// Owners are compared by SID string. The group is not examined; only the owner, DACL and
        /// SACL bits of SecInfo decide the result.
        /// </summary>
        public bool CompareSecurity(CommonSecurityDescriptor SDToCompare)
        {
            CommonSecurityDescriptor mySD = null;
            bool areEqual = false;

            mySD = SecurityDescriptor;

            if ((SecInfo & WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) != 0)
            {
                if (mySD.Owner == null && SDToCompare.Owner == null)
                {
                    SecInfo &= ~WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION;         // no owners are set so just ignore.                            
                }
                else if (mySD.Owner == null || SDToCompare.Owner == null)
                {
                    // Exactly one owner is null: the bit is still cleared, so a missing owner on
                    // either side counts as a match. Only two non-null owners with different SIDs
                    // keep the owner bit set.
                    SecInfo &= ~WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION;
                }
                else if (mySD.Owner != null && SDToCompare.Owner != null)
                {
                    if (mySD.Owner.Value == SDToCompare.Owner.Value)
                    {
                        SecInfo &= ~WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION;          // both owners are the same so just ignore.
                    }
                }
            }

            // The DACL bit is cleared only when CompareACL finds the same explicit ACEs on both
            // sides; the SACL check below follows the same rule.
            if ((SecInfo & WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) != 0)
            {
                if (CompareACL(mySD.DiscretionaryAcl, SDToCompare.DiscretionaryAcl))
                {
                    SecInfo &= ~WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION;
                }
            }

            if ((SecInfo & WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) != 0)
            {
                if (CompareACL(mySD.SystemAcl, SDToCompare.SystemAcl))
                {
                    SecInfo &= ~WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION;
                }
            }

            // Example: SecInfo = OWNER|DACL, the owners are equal and the DACLs differ. The owner
            // bit is cleared and the DACL bit stays, so the method returns false and leaves
            // SecInfo = DACL.
            if ((SecInfo & (WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION
                 | WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION
                 | WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION)) == 0)
            {
                areEqual = true;
            }

            return areEqual;
        }

        /// <summary>
        /// Two null ACLs count as equal; a null on one side counts as different. Otherwise each
        /// non-inherited ACE of the first list needs an exact match among the non-inherited ACEs of
        /// the second list, then the same check runs the other way. An exact match means equal
        /// AceFlags, type, mask, propagation flags, audit flags and SID string. ACE order and
        /// repeat counts are not compared: [A, A] against [A] is true. [A, B] against [A] fails in
        /// the first pass, and [A] against [A, B] fails in the second.
        /// </summary>
        private bool CompareACL(CommonAcl pACL1, CommonAcl pACL2)
        {
            bool retrurnValue = false;
            bool ace1Found = false;
            bool ace2Found = false;

            if (pACL1 == null && pACL2 == null)
            {
                return true;    // no ACLs, so everything is equal.
            }

            if (pACL1 == null || pACL2 == null)
            {
                return false;
            }

            AceEnumerator EnumACL1 = pACL1.GetEnumerator();
            CommonAce aceEntry1;
            CommonAce aceEntry2;

            while (EnumACL1.MoveNext())
            {
                // Every entry must be a CommonAce, otherwise this cast throws.
                aceEntry1 = (CommonAce)EnumACL1.Current;
                ace1Found = false;

                // Inherited ACEs are skipped on both sides, so only explicitly set entries decide
                // equality.
                if ((aceEntry1.AceFlags & AceFlags.Inherited) == 0)             // don't bother comparing the inherited ACLs since they are passed through to the source SD
                {
                    // A fresh enumerator for each outer ACE restarts the search at the start of
                    // the second list. The work therefore grows with the product of the two ACE
                    // counts.
                    AceEnumerator EnumACL2 = pACL2.GetEnumerator();
                    while (EnumACL2.MoveNext())
                    {
                        aceEntry2 = (CommonAce)EnumACL2.Current;
                        if ((aceEntry2.AceFlags & AceFlags.Inherited) == 0)
                        {
                            if (aceEntry1.AceFlags == aceEntry2.AceFlags &&
                                               aceEntry1.AceType == aceEntry2.AceType &&
                                               aceEntry1.AccessMask == aceEntry2.AccessMask &&
                                               aceEntry1.PropagationFlags == aceEntry2.PropagationFlags &&
                                               aceEntry1.AuditFlags == aceEntry2.AuditFlags &&
                                               aceEntry1.SecurityIdentifier.Value == aceEntry2.SecurityIdentifier.Value)
                            {
                                ace1Found = true;
                                break;
                            }
                        }
                    }

                    if (ace1Found == false)
                    {
                        return false;
                    }
                }
            }

            // This second pass catches ACEs present only in the second list, which the first pass
            // cannot see.
            AceEnumerator EnumACL3 = pACL2.GetEnumerator();

            while (EnumACL3.MoveNext())
            {
                aceEntry1 = (CommonAce)EnumACL3.Current;
                ace2Found = false;

                if ((aceEntry1.AceFlags & AceFlags.Inherited) == 0)
                {
                    AceEnumerator EnumACL4 = pACL1.GetEnumerator();
                    while (EnumACL4.MoveNext())
                    {
                        aceEntry2 = (CommonAce)EnumACL4.Current;
                        if ((aceEntry2.AceFlags & AceFlags.Inherited) == 0)
                        {
                            if (aceEntry2.AceFlags == aceEntry1.AceFlags &&
                                               aceEntry2.AceType == aceEntry1.AceType &&
                                               aceEntry2.AccessMask == aceEntry1.AccessMask &&
                                               aceEntry2.PropagationFlags == aceEntry1.PropagationFlags &&
                                               aceEntry2.AuditFlags == aceEntry1.AuditFlags &&
                                               aceEntry2.SecurityIdentifier.Value == aceEntry1.SecurityIdentifier.Value)
                            {
                                ace2Found = true;
                                break;

                            }
                        }
                    }

                    if (ace2Found == false)
                    {
                        // retrurnValue is never changed from false, so this returns false.
                        return retrurnValue;
                    }
                }

            }

            // Both passes found a match for every explicit ACE.
            return true;
        }

        /// <summary>
        /// Same trace with no indentation after line breaks.
        /// </summary>
        public static string TraceSecurityDescriptor(CommonSecurityDescriptor SecurityDescriptor)
        {
            return TraceSecurityDescriptor(SecurityDescriptor, 0);
        }

        /// <summary>
        /// lf is the line break used between sections and flag groups. With Indent = 4 it is a
        /// newline followed by four spaces. The line breaks inside TraceACL's output are plain
        /// newlines, so ACE lines are not indented. A null descriptor yields the single sentence
        /// "No security descriptor set." rather than an exception.
        /// </summary>
        public static string TraceSecurityDescriptor(CommonSecurityDescriptor SecurityDescriptor, int Indent)
        {
            string ReturnTrace = null;
            StringBuilder sbTrace = new StringBuilder(2048);
            string lf = null;
            bool doHdr = false;

            // The catch only rethrows. The finally block still fills ReturnTrace, but when an
            // exception propagates the return below is not reached.
            try
            {
                lf = Environment.NewLine;

                if (Indent > 0)
                {
                    lf = lf + new string(' ', Indent);
                }

                if (SecurityDescriptor == null)
                {
                    sbTrace.Append("No security descriptor set.");
                }
                else
                {
                    // {0:n0} groups the length's digits using the current culture, such as 2,048.
                    sbTrace.AppendFormat("MELRADEXSecurityDescriptor BinaryLength={0:n0}, ControlFlags={1}, IsContainer={2}, IsDS={3}", SecurityDescriptor.BinaryLength, SecurityDescriptor.ControlFlags.ToString(), SecurityDescriptor.IsContainer, SecurityDescriptor.IsDS);

                    // Setting doHdr to true starts a group. The first set flag in the group writes
                    // a line break before its name and clears doHdr; each later flag is preceded
                    // by ", ". With OwnerDefaulted and DiscretionaryAclDefaulted set, the line
                    // reads "SE_OWNER_DEFAULTED, SE_DACL_DEFAULTED". A group with no set flags
                    // writes nothing, not even its line break.
                    doHdr = true;
                    if ((SecurityDescriptor.ControlFlags & ControlFlags.OwnerDefaulted) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_OWNER_DEFAULTED");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.GroupDefaulted) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_GROUP_DEFAULTED");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.DiscretionaryAclDefaulted) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_DACL_DEFAULTED");
                    }


                    if ((SecurityDescriptor.ControlFlags & ControlFlags.SystemAclDefaulted) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_SACL_DEFAULTED");
                    }

                    // Resetting doHdr makes the second group of flags (present, auto-inherit,
                    // protected, RM control, self-relative) start on its own line.
                    doHdr = true;
                    if ((SecurityDescriptor.ControlFlags & ControlFlags.DiscretionaryAclPresent) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_DACL_PRESENT");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.SystemAclPresent) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_SACL_PRESENT");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.DiscretionaryAclAutoInheritRequired) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_DACL_AUTO_INHERIT_REQ");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.SystemAclAutoInheritRequired) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_SACL_AUTO_INHERIT_REQ");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.DiscretionaryAclAutoInherited) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_DACL_AUTO_INHERITED");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.SystemAclAutoInherited) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_SACL_AUTO_INHERITED");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.DiscretionaryAclProtected) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_DACL_PROTECTED");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.SystemAclProtected) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_SACL_PROTECTED");
                    }


                    if ((SecurityDescriptor.ControlFlags & ControlFlags.RMControlValid) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_RM_CONTROL_VALID");
                    }

                    if ((SecurityDescriptor.ControlFlags & ControlFlags.SelfRelative) != 0)
                    {
                        if (doHdr)
                        {
                            sbTrace.Append(lf);
                            doHdr = false;
                        }
                        else
                        {
                            sbTrace.Append(", ");
                        }

                        sbTrace.Append("SE_SELF_RELATIVE");
                    }

                    // Two breaks leave a blank line before the owner section; they are written
                    // even when neither flag group wrote anything.
                    sbTrace.Append(lf); sbTrace.Append(lf);


                    // Owner and group print their SID strings. The "from default" notes come from
                    // the same ControlFlags bits reported in the flag lines above.
                    if (SecurityDescriptor.Owner == null)
                    {
                        sbTrace.Append("No Owner information present.");
                    }
                    else
                    {
                        if ((SecurityDescriptor.ControlFlags & ControlFlags.OwnerDefaulted) != 0)
                        {
                            sbTrace.Append("Owner value obtained from default.");
                        }

                        sbTrace.AppendFormat("Owner={0}", SecurityDescriptor.Owner.Value);
                    }

                    if (SecurityDescriptor.Group == null)
                    {
                        sbTrace.Append(", No Group information present.");
                    }
                    else
                    {
                        if ((SecurityDescriptor.ControlFlags & ControlFlags.GroupDefaulted) != 0)
                        {
                            sbTrace.Append(", Group value obtained from default.");
                        }

                        sbTrace.AppendFormat(", Group={0}", SecurityDescriptor.Group.Value);
                    }

                    sbTrace.Append(lf); sbTrace.Append(lf);

                    // Null ACLs are handled here because TraceACL reads Count on its argument
                    // without a null check.
                    if (SecurityDescriptor.DiscretionaryAcl == null)
                    {
                        sbTrace.Append("No file permissions (DACL) present.");
                    }
                    else
                    {
                        sbTrace.Append("File Permissions (DACL): ");

                        if ((SecurityDescriptor.ControlFlags & ControlFlags.DiscretionaryAclDefaulted) != 0)
                        {
                            sbTrace.Append("DACL values obtained from defaults. ");
                        }

                        sbTrace.Append(TraceACL(SecurityDescriptor.DiscretionaryAcl));
                    }

                    sbTrace.Append(lf); sbTrace.Append(lf);


                    if (SecurityDescriptor.SystemAcl == null)
                    {
                        sbTrace.Append("No auditing (SACL) values present.");
                    }
                    else
                    {
                        sbTrace.Append("Auditing (SACL) Values:");

                        if ((SecurityDescriptor.ControlFlags & ControlFlags.SystemAclDefaulted) != 0)
                        {
                            sbTrace.Append("SACL values obtained from defaults. ");
                        }

                        sbTrace.Append(TraceACL(SecurityDescriptor.SystemAcl));
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                ReturnTrace = sbTrace.ToString();
            }

            return ReturnTrace;
        }

        /// <summary>
        /// For each ACE in ACL order, writes a line with the SID and type name plus propagation and
        /// audit flags. A second line gives the hex mask and AceFlags, and a third line, indented
        /// four spaces, lists the rights found in the mask.
        /// </summary>
        private static string TraceACL(CommonAcl Acl)
        {
            StringBuilder aclTrace = new StringBuilder(1024);

            // Each entry pairs a mask with a label. All 32 bits have their own single-bit entry.
            // Composite masks such as FILE_ALL_ACCESS or STANDARD_RIGHTS_REQUIRED print only when
            // every one of their bits is set, and then in addition to the single-bit names. The
            // top-bit entry uses an unchecked cast because 0x80000000 does not fit a positive int,
            // and as a negative int it matches the top bit of AccessMask.
            ACEFlagName[] aceFlags =
                            {
                                    new ACEFlagName(0x00000001, "file: FILE_READ_DATA, dir: FILE_LIST_DIRECTORY"),
                                    new ACEFlagName(0x00000002, "file: FILE_WRITE_DATA, dir: FILE_ADD_FILE"),
                                    new ACEFlagName(0x00000004, "file: FILE_APPEND_DATA, dir: FILE_ADD_SUBDIRECTORY"),
                                    new ACEFlagName(0x00000008, "FILE_READ_EA"),
                                    new ACEFlagName(0x00000010, "FILE_WRITE_EA"),
                                    new ACEFlagName(0x00000020, "file: FILE_EXECUTE, dir: FILE_TRAVERSE"),
                                    new ACEFlagName(0x00000040, "FILE_DELETE_CHILD"),
                                    new ACEFlagName(0x00000080, "FILE_READ_ATTRIBUTES"),
                                    new ACEFlagName(0x00000100, "FILE_WRITE_ATTRIBUTES"),
                                    new ACEFlagName(0x00000200, "unknown 0200"),
                                    new ACEFlagName(0x00000400, "unknown 0400"),
                                    new ACEFlagName(0x00000800, "unknown 0800"),
                                    new ACEFlagName(0x00001000, "unknown 1000"),
                                    new ACEFlagName(0x00002000, "unknown 2000"),
                                    new ACEFlagName(0x00004000, "unknown 4000"),
                                    new ACEFlagName(0x00008000, "unknown 8000"),
                                    new ACEFlagName(0x001F01FF, "FILE_ALL_ACCESS"),
                                    new ACEFlagName(0x00120089, "FILE_GENERIC_READ"),
                                    new ACEFlagName(0x00120116, "FILE_GENERIC_WRITE"),
                                    new ACEFlagName(0x001200A0, "FILE_GENERIC_EXECUTE"),
                                    new ACEFlagName(0x00010000, "DELETE"),
                                    new ACEFlagName(0x00020000, "READ_CONTROL"),
                                    new ACEFlagName(0x00040000, "WRITE_DAC"),
                                    new ACEFlagName(0x00080000, "WRITE_OWNER"),
                                    new ACEFlagName(0x00100000, "SYNCHRONIZE"),
                                    new ACEFlagName(0x00200000, "unknown 00200000"),
                                    new ACEFlagName(0x00400000, "unknown 00400000"),
                                    new ACEFlagName(0x00800000, "unknown 00800000"),
                                    new ACEFlagName(0x01000000, "ACCESS_SYSTEM_SECURITY"),
                                    new ACEFlagName(0x02000000, "MAXIMUM_ALLOWED"),
                                    new ACEFlagName(0x04000000, "unknown 04000000"),
                                    new ACEFlagName(0x08000000, "unknown 08000000"),
                                    new ACEFlagName(0x10000000, "GENERIC_ALL"),
                                    new ACEFlagName(0x20000000, "GENERIC_EXECUTE"),
                                    new ACEFlagName(0x40000000,    "GENERIC_WRITE"),
                                    new ACEFlagName(unchecked((int)0x80000000),     "GENERIC_READ"),
                                    new ACEFlagName(0x0000FFFF,     "SPECIFIC_RIGHTS_ALL"),
                                    new ACEFlagName(0x000F0000,     "STANDARD_RIGHTS_REQUIRED"),
                                    new ACEFlagName(0x001F0000,     "STANDARD_RIGHTS_ALL"),
            };


            for (int intACLIndex = 0; intACLIndex < Acl.Count; intACLIndex++)
            {
                // Each entry is cast to CommonAce, which throws for any other ACE class.
                CommonAce aceEntry = (CommonAce)Acl[intACLIndex];
                string aceTypeStr = string.Empty;
                var sidValue = aceEntry.SecurityIdentifier.Value;

                switch (aceEntry.AceType)
                {
                    case AceType.AccessAllowed:
                        aceTypeStr = "Access Allowed";
                        break;
                    case AceType.AccessDenied:
                        aceTypeStr = "Access Denied";
                        break;
                    case AceType.SystemAudit:
                        aceTypeStr = "Auditing";
                        break;
                    case AceType.SystemAlarm:
                        aceTypeStr = "SYSTEM_ALARM_ACE_TYPE";
                        break;
                    case AceType.AccessAllowedCompound:
                        aceTypeStr = "ACCESS_ALLOWED_COMPOUND_ACE_TYPE";
                        break;
                    case AceType.AccessAllowedObject:
                        aceTypeStr = "Object Access Allowed";
                        break;
                    case AceType.AccessDeniedObject:
                        aceTypeStr = "Object Access Denied";
                        break;
                    case AceType.SystemAuditObject:
                        aceTypeStr = "Object Auditing";
                        break;
                    case AceType.SystemAlarmObject:
                        aceTypeStr = "SYSTEM_ALARM_OBJECT_ACE_TYPE";
                        break;
                    // ACE types not listed above still print, labelled "Unrecognized ACE Type".
                    default:
                        aceTypeStr = "Unrecognized ACE Type";
                        break;
                }

                aclTrace.Append(Environment.NewLine);
                aclTrace.AppendFormat("{0}: {1}", sidValue, aceTypeStr);
                aclTrace.AppendFormat(", PropagationFlags={0}, AuditFlags={1}", aceEntry.PropagationFlags.ToString(), aceEntry.AuditFlags.ToString());
                aclTrace.Append(Environment.NewLine);

                // {0:x} prints the mask in lowercase hex without leading zeros, such as 0x120089.
                // A mask with the top bit set prints its 32-bit pattern, such as 0x80000000.
                aclTrace.AppendFormat("AccessMask=0x{0:x}, AceFlags={1}", aceEntry.AccessMask, aceEntry.AceFlags);
                aclTrace.Append(Environment.NewLine);
                aclTrace.Append("    ");

                // A zero mask leaves the rights line holding only the four spaces.
                if (aceEntry.AccessMask != 0)
                {
                    for (int ctr = 0; ctr < aceFlags.Count(); ctr++)
                    {
                        // An entry matches when all of its bits are in the mask, and names appear
                        // in table order. Mask 0x00120089 prints "file: FILE_READ_DATA, dir:
                        // FILE_LIST_DIRECTORY, FILE_READ_EA, FILE_READ_ATTRIBUTES,
                        // FILE_GENERIC_READ, READ_CONTROL, SYNCHRONIZE".
                        if (aceFlags[ctr].ACEFlag == (aceFlags[ctr].ACEFlag & aceEntry.AccessMask))
                        {
                            aclTrace.Append(aceFlags[ctr].FlagName);
                            aclTrace.Append(", ");
                        }
                    }

                    // Drops the last ", ". Because every bit has a single-bit entry, a nonzero
                    // mask always adds at least one name, so this never cuts into the four-space
                    // indent.
                    aclTrace.Length -= 2;
                }
            }

            return aclTrace.ToString();
        }

        #endregion Public Methods

        #region Nested Classes

        /// <summary>
        /// Pairs one access-mask value with the label TraceACL prints when all of that value's bits
        /// are present in an ACE's mask.
        /// </summary>
        class ACEFlagName
        {
            public int ACEFlag { get; set; }
            public string FlagName { get; set; }

            public ACEFlagName(int flags, string description)
            {
                ACEFlag = flags;
                FlagName = description;
            }
        }
        #endregion Nested Classes
    }
}
