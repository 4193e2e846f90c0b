/*
 * Declares three int-backed enumerations with explicit values, so each name keeps a fixed integer
 * when cast to or from int.
 */
using System;

namespace RenvaVik
{
    /// <summary>
    /// Values 0 to 13 are contiguous; 1-4 and 8-11 carry the same names and numbers as in
    /// emskTypeTTG7000ClassTypeId, so a cast between the two keeps those names.
    /// </summary>
    public enum msktype : int
    {
        ModeCReply = 0,
        DFModeS112Bits = 1,
        DFModeS56Bits = 2,
        UFModeS112Bits = 3,
        UFModeS56Bits = 4,
        ATCRBSModeC = 5,
        ATCRBSModeCModeSAllCall = 6,
        ATCRBSModeCOnlyAllCall = 7,
        UFInterrogation112Bits = 8,
        DFReply = 9,
        BDS = 10,
        UFInterrogation56Bits = 11,
        AsterixBDS = 12,
        CommBBDS = 13
    }

    /// <summary>
    /// Casting an int outside 0-2 still yields an eDataFormat value, just not a named one.
    /// </summary>
    public enum eDataFormat : int
    {
        Binary = 0,
        Hexadecimal = 1,
        Decimal = 2
    }

    /// <summary>
    /// Values run 0 to 24 without gaps; 12 and 13 keep entries named Deleted12 and Deleted13, so
    /// those integers still map to named members.
    /// </summary>
    public enum emskTypeTTG7000ClassTypeId : int
    {
        ATCRBSReply = 0,
        DFModeS112Bits = 1,
        DFModeS56Bits = 2,
        UFModeS112Bits = 3,
        UFModeS56Bits = 4,
        ModeCwS1 = 5,
        AllCallModeCSw51 = 6,
        AllCallModeCOnlywS1l = 7,
        UFInterrogation112Bits = 8,
        DFReply = 9,
        BDS = 10,
        UFInterrogation56Bits = 11,
        Deleted12 = 12,
        Deleted13 = 13,
        ModeAInterrogation = 14,
        ModeCInterrogation = 15,
        AllCallModeCOnly = 16,
        AllCallModeAOnly = 17,
        AllCallModeCS = 18,
        AllCallModeAS = 19,
        AllCallModeAOnlyWS1 = 20,
        ModeAWS1 = 21,
        AllCallModeASwS1 = 22,
        Undefined = 23,
        CommBRegister = 24
    }
}
