/*
 * Mirrors a COM user-info struct: seven BSTR strings followed by four signed-byte flags, laid out
 * in this order.
 */
using System;
using System.Runtime.InteropServices;

namespace CVIOACCESS_COM
{
    /// <summary>
    /// Sequential layout with 4-byte packing. The Guid and TypeIdentifier attributes make it an
    /// embedded interop type, equivalent to the struct of that name in the COM type library.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [Guid("0E849B14-D930-4AE6-B147-A70273EE8B29"), TypeIdentifier("27b41289-7311-4fc4-832a-8f97dd2bc021", "CVIOACCESS_COM.CTUSERINFO_VP")]
    public struct CTUSERINFO_VP
    {
        [MarshalAs(UnmanagedType.BStr)]
        public string CardID;
        [MarshalAs(UnmanagedType.BStr)]
        public string Password;
        [MarshalAs(UnmanagedType.BStr)]
        public string WorkID;
        [MarshalAs(UnmanagedType.BStr)]
        public string PersonalInfo;
        [MarshalAs(UnmanagedType.BStr)]
        public string ExpiryDate;
        [MarshalAs(UnmanagedType.BStr)]
        public string RFU1;
        [MarshalAs(UnmanagedType.BStr)]
        public string RFU2;
        public SByte APB;
        public SByte SegmentID;
        public SByte IOCtrlStatus;
        public SByte EnableExpiryDate;
    }
}
