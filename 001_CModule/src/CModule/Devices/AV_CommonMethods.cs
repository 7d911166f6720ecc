using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using telvetix;
using ToolKit;

namespace CModule.Devices
{
    /// <summary>
    /// What the Anviz drivers (old and new CKT SDK, CChex) share: the record download, the user
    /// upload and the text and template conversions.
    /// </summary>
    public static class AV_CommonMethods
    {
        /// <summary>
        /// Downloads every punch of device <paramref name="sno"/> into <paramref name="buffer"/>,
        /// counting them in <paramref name="count"/> and reporting progress on the worker. False when
        /// the device refuses or the download is cancelled.
        /// </summary>
        public static bool DownloadRecords(ref BGW_controller bgw, int idDevice, IAVInterop AV, ref List<CKT_AV.CLOCKINGRECORD> buffer, ref int count, int sno)
        {
            int taskId = 0;
            if (AV.CKT_GetClockingRecordEx(sno, ref taskId) != 1)
                return false;

            int size = Marshal.SizeOf(typeof(CKT_AV.CLOCKINGRECORD));
            int ret;
            do
            {
                // each progress call hands back a batch; 0 is a failure, 1 the last batch
                int total = 0, batch = 0, address = 0;
                ret = AV.CKT_GetClockingRecordProgress(taskId, ref total, ref batch, ref address);
                if (ret == 0)
                    return false;
                int offset = address;
                for (int i = 0; i < batch; i++)
                {
                    if (bgw.CancellationPending || tsglobal.STOP_ALL)
                    {
                        AV.CKT_FreeMemory(address);
                        return false;
                    }
                    var record = new CKT_AV.CLOCKINGRECORD();
                    AV.RtlMoveMemory(ref record, offset, size);
                    offset += size;
                    buffer.Add(record);
                    count++;
                    bgw.ReportProgress(total > 0 ? count * 100 / total : 0, idDevice);
                }
                if (address != 0)
                    AV.CKT_FreeMemory(address);
            } while (ret != 1);
            return true;
        }

        /// <summary>
        /// A text read from the device, without its zero padding and surrounding blanks.
        /// </summary>
        public static string AV_ClearString(string text)
        {
            return tsglobal.Pulisci(text);
        }

        /// <summary>
        /// Writes the user's number, name, password, card, group and administrator flag on the device;
        /// 1 when the device took them.
        /// </summary>
        public static int AV_User_Upload(CTS_User user, AVOld_Device device, IAVInterop AV)
        {
            var person = new CKT_AV.PERSONINFO
            {
                PersonID = user.idUser,
                Name = Fixed(user.Username, 20),
                Password = Fixed(user.Pwd, 8),
                CardNo = uint.TryParse(user.Card, out uint card) && card > 0 ? card : 0xFFFFFFFF,
                Group = user.tzGroup,
                Other = user.isAdmin ? 1 : 0
            };
            return AV.CKT_ModifyPersonInfo(device.Serial.IsNumeric() ? device.Serial.ToInt() : 0, ref person);
        }

        private static byte[] Fixed(string text, int length)
        {
            byte[] bytes = new byte[length];
            byte[] source = Encoding.Default.GetBytes(text ?? "");
            Array.Copy(source, bytes, Math.Min(source.Length, length));
            return bytes;
        }

        /// <summary>
        /// A fingerprint template as the product stores it: each byte as three decimal digits, each
        /// digit d written as 9 - d (the reverse of AVCom_Device.SetBiometricData); the byte count in
        /// nData1.
        /// </summary>
        public static void AV_FP_to_TS_FP(ref byte[] fp, ref bioInfo bio)
        {
            var sb = new StringBuilder(fp.Length * 3);
            foreach (byte b in fp)
                foreach (char digit in b.ToString("000"))
                    sb.Append((char)('9' - digit + '0'));
            bio.sData1 = sb.ToString();
            bio.nData1 = fp.Length;
        }
    }
}
