/*
 * Mirrors a COM event struct with five slots numbered 1 to 5. Each slot holds an Int32 record
 * index, a BSTR card id, a BSTR time string and an Int32 type id.
 */
using System;
using System.Runtime.InteropServices;

namespace CVIOACCESS_COM
{
    /// <summary>
    /// The sequential layout with 4-byte packing keeps all twenty fields in this order, so adding
    /// or reordering a slot changes the layout the COM side reads.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [Guid("5EEE1CAC-3754-4231-85F1-AFCCD2DDA40E"), TypeIdentifier("27b41289-7311-4fc4-832a-8f97dd2bc021", "CVIOACCESS_COM.stEvent")]
    public struct stEvent
    {
        public Int32 RecordIndex1;
        [MarshalAs(UnmanagedType.BStr)]
        public string pCardID1;
        [MarshalAs(UnmanagedType.BStr)]
        public string RecordTime1;
        public Int32 RecordTypeID1;
        public Int32 RecordIndex2;
        [MarshalAs(UnmanagedType.BStr)]
        public string pCardID2;
        [MarshalAs(UnmanagedType.BStr)]
        public string RecordTime2;
        public Int32 RecordTypeID2;
        public Int32 RecordIndex3;
        [MarshalAs(UnmanagedType.BStr)]
        public string pCardID3;
        [MarshalAs(UnmanagedType.BStr)]
        public string RecordTime3;
        public Int32 RecordTypeID3;
        public Int32 RecordIndex4;
        [MarshalAs(UnmanagedType.BStr)]
        public string pCardID4;
        [MarshalAs(UnmanagedType.BStr)]
        public string RecordTime4;
        public Int32 RecordTypeID4;
        public Int32 RecordIndex5;
        [MarshalAs(UnmanagedType.BStr)]
        public string pCardID5;
        [MarshalAs(UnmanagedType.BStr)]
        public string RecordTime5;
        public Int32 RecordTypeID5;

    }
}
