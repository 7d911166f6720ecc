/*
 * Wraps the AvzScanner native library: finding and opening device 0, capturing a raw image,
 * extracting a 256-byte feature from it and packing two features into one buffer. find_ubio and
 * start_ubio are expected to succeed before get_bio or get_bio_feature read from the device. Both
 * capture methods fill the class-wide static buffers, pass the raw and processed images through
 * temporary BMP files to get in-memory Images, and return false on any exception. AV_scanner_bio
 * gathers up to two differing features from successive captures and packs them with CreateFP.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Media;
using System.IO;
using System.Windows.Forms;
using ToolKit;

namespace CModule {
	public static class CKT_AV_Bio {

	    [DllImport("AvzScanner.dll")]
	    public static extern ushort AvzFindDevice(byte[] pDeviceName);

	    [DllImport("AvzScanner.dll")]
	    public static extern uint AvzOpenDevice(short uDeviceID, uint hWnd);

	    [DllImport("AvzScanner.dll")]
	    public static extern void AvzCloseDevice(short uDeviceID);

	    [DllImport("AvzScanner.dll")]
	    public static extern void AvzGetImage (short uDeviceID, byte[] pImage, ref ushort uStatus );

	    /// <summary>
	    /// The IntPtr overloads of AvzGetImage and AvzProcess let a caller pass unmanaged memory it
	    /// allocated itself instead of a managed byte array.
	    /// </summary>
	    [DllImport("AvzScanner.dll")]
	    public static extern void AvzGetImage(short uDeviceID, IntPtr pImage, ref ushort uStatus);

	    [DllImport("AvzScanner.dll")]
	    public static extern void AvzGetCard (short uDeviceID, ref uint lCardID);

	    [DllImport("AvzScanner.dll")]
	    public static extern int AvzProcess(byte[] pimagein, byte[] feature, byte[] pimagebin, byte bthin, byte bdrawfea, ushort uRate);

	    [DllImport("AvzScanner.dll")]
	    public static extern int AvzProcess(IntPtr ptr, byte[] feature, byte[] pimagebin, byte bthin, byte bdrawfea, ushort uRate);

	    [DllImport("AvzScanner.dll")]
	    public static extern ushort AvzSaveHueBMPFile([MarshalAs(UnmanagedType.LPStr)]string pName, byte[] praw);

	    [DllImport("AvzScanner.dll")]
	    public static extern ushort AvzSaveClrBMPFile([MarshalAs(UnmanagedType.LPStr)]string pName, byte[] praw);

	    [DllImport("AvzScanner.dll")]
	    public static extern ushort AvzShowImage(IntPtr pHND, byte[] praw, UInt32 a, UInt32 b, UInt32 c, UInt32 d, UInt32 e, UInt32 f, UInt32 g, UInt32 h);
	
        [DllImport("AvzScanner.dll")]
        public static extern ushort AvzPackFeature(byte[] pFeature1, byte[] pFeature2, byte[] pFeatureBuf);

        [DllImport("AvzScanner.dll")]
	    public static extern ushort AvzUnpackFeature(byte[] pFeatureBuf, [Out] byte[] pFeature1, [Out] byte[] pFeature2);

	    [DllImport("AvzScanner.dll")]
	    public static extern int AvzMatch(byte[] pFeature1, byte[] pFeature2, ushort level, ushort rotate);

	    [DllImport("AvzScanner.dll")]
	    public static extern int AvzMatchN(byte[] pFeature, byte[] gpFeatureLib, UInt32 FingerNum, ushort level, ushort rotate);

        /// <summary>
        /// Returns true only when AvzFindDevice returns a value above zero. Any exception, such as
        /// the native library failing to load, yields false instead of propagating.
        /// </summary>
        public static bool find_ubio() {
            try {
                byte[] pDeviceName = new byte[1024];
                if (AvzFindDevice(pDeviceName) > 0) {
                    return true;
                } else {
                    return false;
                }
            } catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Opens device 0 with a zero window handle and treats a return of 0 as success. An
        /// exception from the native call is logged to the console and reported as false.
        /// </summary>
        public static bool start_ubio() {
            long read = -1;
            try {
                read = AvzOpenDevice(0, 0);
            } catch (Exception ex) {
                Console.WriteLine("Ex[start_ubio]: " + ex.Message);
                return false;
            }

            if (read == 0) {
                return true;

            } else {
                Console.WriteLine("start_ubio failed");
                return false;
            }
        }

        /// <summary>
        /// Holds one capture's results: two 256-byte feature slots, filled by get_bio or
        /// SetFeature, and a 512-byte buffer that CreateFP packs them into.
        /// </summary>
        public class AV_scanner_bio {
            public Image preview;
            public Image keymap;
            public byte[] gpImage;
            public byte[] gpBin;
            public byte[] gpFeature1;
            public byte[] gpFeature2;
            public byte[] gpFeatureBuf;
            /// <summary>
            /// Set by the external CreateFP overload and never cleared, so FP_Ready stays true for
            /// this instance from then on.
            /// </summary>
            private bool fpExternalReady = false;
            public AV_scanner_bio() {
                preview = null;
                keymap = null;
                gpImage = new byte[75776];
                gpBin = new byte[75776];
                gpFeature1 = new byte[256];
                gpFeature2 = new byte[256];
                gpFeatureBuf = new byte[512];
            }
            public bool FP_Ready {
                get {
                    return (!gpFeatureBuf.empty() || fpExternalReady);
                }
            }

            /// <summary>
            /// Packs only when both slots pass the ToolKit empty() check. The native return code is
            /// ignored, so the result comes from FP_Ready, which can already be true from an
            /// earlier pack even when this call packed nothing.
            /// </summary>
            public bool CreateFP() {
                if (!gpFeature1.empty() && !gpFeature2.empty()) {
                    AvzPackFeature(gpFeature1, gpFeature2, gpFeatureBuf);
                } else {
                    Console.WriteLine("FP Creation failed, empty gpFeature?");
                }
                return FP_Ready;
            }

            public bool CreateFP(ref byte[] externalBuffer) {
                if (!gpFeature1.empty() && !gpFeature2.empty()) {
                    AvzPackFeature(gpFeature1, gpFeature2, externalBuffer);
                    fpExternalReady = true;
                } else {
                    Console.WriteLine("FP Creation failed, empty gpFeature?");
                }
                return FP_Ready;
            }

            /// <summary>
            /// Fills the first free slot, gpFeature1 before gpFeature2, and does nothing once both
            /// are set. A candidate is dropped when its byte sum equals the other slot's sum. For
            /// example, with the other slot summing to 1200, a new array summing to 1200 is
            /// rejected even if its bytes differ. Slots get ToArray copies, so later writes to the
            /// caller's array do not reach them.
            /// </summary>
            public void SetFeature(byte[] gpFeature) {
                if (gpFeature.empty()) return;  //feature is empty

                if (this.gpFeature1.empty()) {    //gpFeature1 is unset, check gpFeature2

                    //gpFeature1 is unset, gpFeature2 is not, check if gpfeature and gpfeature2 are the same
                    if (gpFeature2.Sum(b => b) != gpFeature.Sum(b => b)) { this.gpFeature1 = gpFeature.ToArray(); }

                } else if (this.gpFeature2.empty()) {//gpFeature2 is unset, check gpFeature1

                    //gpFeature2 is unset, gpFeature1 not, check if gpFeature and gpFeature1 are the same
                    if (gpFeature1.Sum(b => b) != gpFeature.Sum(b => b)) { this.gpFeature2 = gpFeature.ToArray(); }
                }
            }

            public int FeatureAmount {
                get {
                    int c = 0;
                    if (!gpFeature1.empty()) c += 1;
                    if (!gpFeature2.empty()) c += 1;
                    return c;
                }
            }
        }

        /// <summary>
        /// These buffers are shared by every capture call, so each capture overwrites the image,
        /// binary and feature data left by the one before.
        /// </summary>
        public static byte[] gpImage = new byte[75776];
        public static byte[] gpBin = new byte[75776];
        public static byte[] gpFeature = new byte[256];
        public static byte[] gpFeatureA = new byte[256];
        public static byte[] gpFeatureB = new byte[256];
        public static byte[] gpFeatureBuf = new byte[512];
        public static byte[] gpFeatureLib1 = new byte[2560000];
        public static byte[] gpFeatureLib2 = new byte[2560000];

        /// <summary>
        /// Reads the device image into gpImage and saves it as a hue BMP. AvzProcess then fills
        /// gpFeature and the processed image gpBin, which is saved as a colour BMP. Each file image
        /// is saved into a MemoryStream and disposed, then copied into a Bitmap so bio holds
        /// neither the file nor the stream. If a later step throws, fields already set, such as
        /// preview, keep their new values.
        /// </summary>
        public static bool get_bio(ref AV_scanner_bio bio) {
            try {
                // Names use minutes, seconds and ten-thousandths of a second, so 10:05:12.3456
                // gives avz_p_05123456.bmp. They repeat every hour, so a leftover file with the
                // same name is deleted first.
                string FilePath = Path.GetTempPath() + "avz_p_" + DateTime.Now.ToString("mmssffff") + ".bmp";
                if (File.Exists(FilePath)) File.Delete(FilePath);

                string FilePath2 = Path.GetTempPath() + "avz_k_" + DateTime.Now.ToString("mmssffff") + ".bmp";
                if (File.Exists(FilePath2)) File.Delete(FilePath2);

                ushort status = 0;
                AvzGetImage(0, gpImage, ref status);
                AvzSaveHueBMPFile(FilePath, gpImage);
                Image p = Image.FromFile(FilePath);
                var ms = new MemoryStream();
                p.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                p.Dispose();

                using (Image img = Image.FromStream(ms)) bio.preview = new Bitmap(img);
                ms.Close();

                AvzProcess(gpImage, gpFeature, gpBin, 1, 1, 94);
                AvzSaveClrBMPFile(FilePath2, gpBin);

                Image k = Image.FromFile(FilePath2);
                ms = new MemoryStream();
                k.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                k.Dispose();
                using (Image img = Image.FromStream(ms)) bio.keymap = new Bitmap(img);
                ms.Close();

                // Apart from gpFeature1, which is copied, these assign references to the shared
                // static buffers. The next capture through this class overwrites their contents.
                bio.gpImage = gpImage;
                bio.gpFeature1 = gpFeature.ToArray();
                bio.gpBin = gpBin;
                bio.gpFeatureBuf = gpFeatureBuf;

                return true;
            } catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Runs the same capture as get_bio. AvzProcess writes the feature straight into the
        /// caller's array, and the images go to the ref parameters.
        /// </summary>
        public static bool get_bio_feature(ref byte[] gpFeature, ref Image preview, ref Image keyMap) {
            try {

                string FilePath = Path.GetTempPath() + "avz_p_" + DateTime.Now.ToString("mmssffff") + ".bmp";
                if (File.Exists(FilePath)) File.Delete(FilePath);

                string FilePath2 = Path.GetTempPath() + "avz_k_" + DateTime.Now.ToString("mmssffff") + ".bmp";
                if (File.Exists(FilePath2)) File.Delete(FilePath2);

                ushort status = 0;
                AvzGetImage(0, gpImage, ref status);

                AvzSaveHueBMPFile(FilePath, gpImage);

                AvzProcess(gpImage, gpFeature, gpBin, 1, 1, 94);
                AvzSaveClrBMPFile(FilePath2, gpBin);

                preview = Image.FromFile(FilePath);
                var ms = new MemoryStream();
                preview.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                preview.Dispose();
                // Unlike keyMap, preview is not copied into a Bitmap, so this first MemoryStream
                // stays referenced by the image; GDI+ needs the stream of an Image.FromStream
                // result to stay open.
                preview = Image.FromStream(ms);

                keyMap = Image.FromFile(FilePath2);
                ms = new MemoryStream();
                keyMap.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                keyMap.Dispose();
                using (Image img = Image.FromStream(ms)) keyMap = new Bitmap(img);

                ms.Close();

                return true;
            } catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Writes the packed result into fpFeatureBuff and discards the native return code. The ref
        /// modifiers do not change which arrays are used.
        /// </summary>
        public static void packDualFeatures(ref byte[] fpFeatureOne, ref byte[] fpFeatureTwo, ref byte[] fpFeatureBuff) {
            AvzPackFeature(fpFeatureOne, fpFeatureTwo, fpFeatureBuff);
        }
    }
}
