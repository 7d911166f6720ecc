/*
 * Lists the ways a user identifies at a device, single or combined, and the known biometric
 * template formats.
 */
using CModule.Devices;

namespace telvetix
{
    public enum User_IdMode
    {
        undefined = 0,
        card = 1,
        pw = 2,
        fp = 3,
        face = 4,
        iris = 5,
        card_or_pw = 6,
        card_or_fp = 7,
        card_or_face = 8,
        card_and_pw = 9
    }

    public enum bioType
    {
        undefined = 0,
        ZK_FP = 1,
        AV_FP = 2,
        ZK_Face = 3,
        CMI_Face = 4,
        CMI_Iris = 5,
        AVCOM_FP = 6
    }

}
