/*
 * Builds a visitor QR code bitmap. It takes the native SDK's default input structure, sets the
 * time, type and validity fields, and writes the structure back to native memory. It then asks the
 * SDK for an encrypted string built from a random id, a key and the comma-joined device list.
 * ZXing renders that string as a 160×160 QR image.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using ZXing;
using ZXing.QrCode;
using ZXing.QrCode.Internal;

namespace CModule {
    public static class LLKM {

        private const byte
            DeviceType_DoorCtrl = 0,
            DeviceType_Elevator = 1,
            QrCodeType_Owner = 0,
            QrCodeType_Vistor = 1,
            NetControl_Need = 0,
            NetControl_Conditional = 1,
            UserType_Normal = 0,
            UserType_Vip = 1,
            UserType_Disability = 2,
            UserType_High_Vip = 3;

        [DllImport("LLV3QRCodeSdk32.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr LLV3QRCodeCreateDefautInput();

        [DllImport("LLV3QRCodeSdk32.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr LLV3QRCodeCreateEncryStr(IntPtr input, string llid, string secKey, string macStrings);
        static Random Rand = new Random();

        public static Bitmap create_qrcard(byte valid_times, DateTime start_time, double valid_hours, string[] devices) {
            QrCodeInput qrCodeInput;
            qrCodeInput = new QrCodeInput();

            IntPtr qrcodeInputRemote = LLKM.LLV3QRCodeCreateDefautInput();
            // PtrToStructure produces a managed copy, so the edits below reach the SDK only
            // through the StructureToPtr call later on.
            qrCodeInput = (QrCodeInput)Marshal.PtrToStructure(qrcodeInputRemote, typeof(QrCodeInput));

            // The 1970-01-01 base is converted to local time, and one hour is added when the
            // current time is in daylight saving. Creation time is counted from it in milliseconds
            // and the start time in whole minutes, so a start_time one day after the base gives
            // 1440.
            DateTime chinaTimeBase = System.TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1, 0, 0, 0, 0));
            if (DateTime.Now.IsDaylightSavingTime()) chinaTimeBase = chinaTimeBase.AddHours(1);
            qrCodeInput.qrcode_auto_floor = 1; // 1 = auto
            qrCodeInput.qrcode_create_timespan = (ulong)(DateTime.Now - chinaTimeBase).TotalMilliseconds;
            qrCodeInput.qrcode_device_type = LLKM.DeviceType_DoorCtrl;
            qrCodeInput.qrcode_net_control_type = LLKM.NetControl_Conditional;
            qrCodeInput.qrcode_start_timespan = (uint)(start_time - chinaTimeBase).TotalMinutes;
            qrCodeInput.qrcode_type = LLKM.QrCodeType_Vistor;
            qrCodeInput.qrcode_usr_type = LLKM.UserType_Normal;

            // The hours are converted to minutes, then clamped to 0..4095 before the ushort cast.
            // The cast truncates any fractional part, so 2.9 minutes becomes 2.
            double valid_minutes = valid_hours * 60;
            if (valid_minutes < 0) valid_minutes = 0;
            if (valid_minutes > 4095) valid_minutes = 4095;
            qrCodeInput.qrcode_valid_minutes = (ushort)valid_minutes;
            qrCodeInput.qrcode_valid_times = valid_times; //motion count

            Marshal.StructureToPtr(qrCodeInput, qrcodeInputRemote, false);

            // Each of the 4 random bytes becomes two hex digits, because "X" alone gives 0x0A as
            // "A". For example, bytes 0A FF 01 3C become "0AFF013C", and the pad to 10 makes
            // "000AFF013C".
            byte[] email_pass_prefix = new byte[4];
            LLKM.Rand.NextBytes(email_pass_prefix);
            string llid = "";
            foreach (var b in email_pass_prefix) { llid += b.ToString("X").PadLeft(2, '0'); }
            llid = llid.PadLeft(10, '0');  //pad to 10, 

            //for qr code
            IntPtr outK = LLKM.LLV3QRCodeCreateEncryStr(qrcodeInputRemote, llid, "<secret-key>", string.Join(",", devices));
            // The SDK's result pointer is read as an ANSI string, and that text is what the QR
            // code encodes.
            string createString = Marshal.PtrToStringAnsi(outK);

            BarcodeWriter qr_write = new BarcodeWriter();
            qr_write.Format = BarcodeFormat.QR_CODE;
            qr_write.Options = new QrCodeEncodingOptions {
                Width = 160, Height = 160, Margin = 0, CharacterSet = "UTF-8",
                ErrorCorrection = ZXing.QrCode.Internal.ErrorCorrectionLevel.M };
            return qr_write.Write(createString);
        }
    }
}
