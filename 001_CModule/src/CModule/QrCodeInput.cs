/*
 * Sequential struct for passing QR code parameters to native code. Each MarshalAs fixes the
 * unmanaged width of its field. Pack = 8 aligns each field to its own size, so one padding byte
 * comes before the uint and four before the UInt64.
 */
using System;
using System.Runtime.InteropServices;

namespace CModule
{
    [StructLayout(LayoutKind.Sequential, Pack = 8)]
    public struct QrCodeInput
    {
        [MarshalAs(UnmanagedType.U1)]
        public Byte qrcode_device_type;
        [MarshalAs(UnmanagedType.U1)]
        public Byte qrcode_type;
        [MarshalAs(UnmanagedType.U1)]
        public Byte qrcode_net_control_type;
        [MarshalAs(UnmanagedType.U4)]
        public uint qrcode_start_timespan;
        [MarshalAs(UnmanagedType.U2)]
        public UInt16 qrcode_valid_minutes;
        [MarshalAs(UnmanagedType.U1)]
        public Byte qrcode_valid_times;
        [MarshalAs(UnmanagedType.U1)]
        public Byte qrcode_usr_type;
        [MarshalAs(UnmanagedType.U8)]
        public UInt64 qrcode_create_timespan;
        [MarshalAs(UnmanagedType.U1)]
        public Byte qrcode_auto_floor;
        /// <summary>
        /// ByValArray places exactly 92 bytes inline at the end of the struct. The array must be
        /// that long when the struct is marshalled.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 92, ArraySubType = UnmanagedType.U1)]
        public Byte[] qrcode_manaul_floors;
    }
}
