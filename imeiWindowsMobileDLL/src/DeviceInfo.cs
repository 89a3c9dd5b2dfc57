/*
 * Reads the manufacturer, model, revision, serial number and subscriber ID of a Windows Mobile
 * device once, when a DeviceInfo is built, and exposes them as read-only strings. The constructor
 * calls GetDeviceInfo, which goes through the telephony calls in the private NativeTapi class in a
 * fixed order: initialize, negotiate the API version for device 0, open that line, then ask for
 * general info twice. The first request learns the buffer size needed and the second fills that
 * buffer. Each string is cut out of the returned bytes by a size and offset pair laid out as in
 * LINEGENERALINFO. The failure returns and the normal end release the line and application handles
 * in reverse order of opening.
 */
#region " imeiWindowsMobileDLL / Méthode pour récupérer les numéro IMEI, série etc... "

using System;
using System.Text;
using System.Runtime.InteropServices;

namespace imeiWindowsMobileDLL
{
    public class DeviceInfo
    {
        /// <summary>
        /// Each backing field stays null unless its string is present in the general info returned
        /// by the device.
        /// </summary>
        private string _manufacture;

        public string Manufacture
        {
            get { return _manufacture; } 
        }

        private string _model;
        public string Model
        {
            get { return _model; }
        }

        private string _revision;
        public string Revision
        {
            get { return _revision; }
        }

        private string _serialNumber;
        public string SerialNumber
        {
            get { return _serialNumber; }
        }
        private string _subscriberID;
        /// <summary>
        /// IMSI
        /// </summary>
        public string SubscriberID
        {
            get { return _subscriberID; }
        }

        /// <summary>
        /// All native work happens here, synchronously, so the properties never change after
        /// construction and each new instance queries the device again.
        /// </summary>
        public DeviceInfo()
        {
            GetDeviceInfo();
        }

        private void GetDeviceInfo()
        {
            IntPtr hLineApp;
            int numDevs;

            // Passed by ref to lineInitializeEx and then overwritten by the version negotiated
            // below, which is the value lineOpen receives.
            int dwVersion = 0x00020000; // 2.0 

            LINEINITIALIZEEXPARAMS lpLineInitializeExParams = new LINEINITIALIZEEXPARAMS();
            // Total and needed size are both the marshaled size of the struct, which tells the
            // native call how large the caller's block is.
            lpLineInitializeExParams.dwTotalSize = (uint)Marshal.SizeOf(lpLineInitializeExParams);
            lpLineInitializeExParams.dwNeededSize = lpLineInitializeExParams.dwTotalSize;
            lpLineInitializeExParams.dwOptions = 0x000000002;
            lpLineInitializeExParams.hEvent = IntPtr.Zero;
            lpLineInitializeExParams.hCompletionPort = IntPtr.Zero;

            int retCode = NativeTapi.lineInitializeEx(out hLineApp, IntPtr.Zero, IntPtr.Zero, null, out numDevs, ref dwVersion, ref lpLineInitializeExParams);
            // Any non-zero TAPI result leaves every property null; the early returns after this
            // point close the line and shut down the application handle opened so far.
            if (retCode != 0) return;

            int dwAPILowVersion = 0x10004; // 1.4 
            int dwAPIHighVersion = 0x20000; // 2.0 

            LINEEXTENSIONID lpExtensionID;
            // Only device 0 is negotiated and opened; the other devices counted in numDevs are not
            // looked at.
            int retVal = NativeTapi.lineNegotiateAPIVersion(hLineApp, 0, dwAPILowVersion, dwAPIHighVersion, out dwVersion, out lpExtensionID);
            if (retVal != 0)
            {
                NativeTapi.lineShutdown(hLineApp);
                return;
            }

            IntPtr hLine = IntPtr.Zero;

            // Use DEVICE_ID (0), Privilege = LINECALLPRIVILEGE_MONITOR (0x00000002), MediaMode = LINEMEDIAMODE_INTERACTIVEVOICE (0x00000004).
            retCode = NativeTapi.lineOpen(hLineApp, 0, out hLine, dwVersion, 0, IntPtr.Zero, 0x00000002, 0x00000004, IntPtr.Zero);

            if (retCode != 0)
            {
                NativeTapi.lineShutdown(hLineApp);
                return;
            }



            // The struct holds 13 Int32 fields, so this first buffer is 52 bytes, only the fixed
            // part with no room for strings.
            int size = Marshal.SizeOf(new LINEGENERALINFO());
            Byte[] bytes = new Byte[size];
            // Writes the buffer length into its first 4 bytes in the machine's byte order, as
            // dwTotalSize, so the call knows how much space it may fill.
            Byte[] byteSize = System.BitConverter.GetBytes(size);
            for (int i = 0; i < byteSize.Length; i++)
            {
                bytes[i] = byteSize[i];
            }

            // When this sizing call fails, dwNeededSize stays 0 and there is nothing to size the
            // second call by, so both handles are released and every property stays null.
            retVal = NativeTapi.lineGetGeneralInfo(hLine, bytes);
            if (retVal != 0)
            {
                NativeTapi.lineClose(hLine);
                NativeTapi.lineShutdown(hLineApp);
                return;
            }


            // Reads dwNeededSize, the second Int32 at byte 4, which is the full size including the
            // variable string data. For example, a value of 120 gives a 120-byte buffer whose
            // first 4 bytes again hold 120.
            int size0 = System.BitConverter.ToInt32(bytes, 4);
            bytes = new Byte[size0];
            byteSize = System.BitConverter.GetBytes(size0);
            for (int i = 0; i < byteSize.Length; i++)
            {
                bytes[i] = byteSize[i];
            }

            retVal = NativeTapi.lineGetGeneralInfo(hLine, bytes);

            if (retVal != 0)
            {
                NativeTapi.lineClose(hLine);
                NativeTapi.lineShutdown(hLineApp);
                return;
            }

            int stringSize;
            int stringOffset;
            // Every field is 4 bytes, so the manufacturer size is the fourth Int32 at byte 12 and
            // its offset the fifth at byte 16. Each later pair sits 8 bytes further on: model
            // 20/24, revision 28/32, serial 36/40, subscriber 44/48.
            stringSize = BitConverter.ToInt32(bytes, 12);
            stringOffset = BitConverter.ToInt32(bytes, 16);

            // Size and offset are counted in bytes from the start of the buffer. A zero for either
            // means the string is absent, and the field is left null.
            if (stringSize > 0 && stringOffset > 0)
            {
                // The text is UTF-16, so a size of 14 bytes gives 7 characters. The Substring
                // keeps only what comes before the first null character, which drops the
                // terminator and anything after it.
                _manufacture = Encoding.Unicode.GetString(bytes, stringOffset, stringSize);
                _manufacture = _manufacture.Substring(0, _manufacture.IndexOf('\0'));
            }
            stringSize = BitConverter.ToInt32(bytes, 20);
            stringOffset = BitConverter.ToInt32(bytes, 24);

            if (stringSize > 0 && stringOffset > 0)
            {
                _model = Encoding.Unicode.GetString(bytes, stringOffset, stringSize);
                _model = _model.Substring(0, _model.IndexOf('\0'));
            }
            stringSize = BitConverter.ToInt32(bytes, 28);
            stringOffset = BitConverter.ToInt32(bytes, 32);

            if (stringSize > 0 && stringOffset > 0)
            {
                _revision = Encoding.Unicode.GetString(bytes, stringOffset, stringSize);
                _revision = _revision.Substring(0, _revision.IndexOf('\0'));
            }
            stringSize = BitConverter.ToInt32(bytes, 36);
            stringOffset = BitConverter.ToInt32(bytes, 40);

            if (stringSize > 0 && stringOffset > 0)
            {
                _serialNumber = Encoding.Unicode.GetString(bytes, stringOffset, stringSize);
                _serialNumber = _serialNumber.Substring(0, _serialNumber.IndexOf('\0'));
            }
            stringSize = BitConverter.ToInt32(bytes, 44);
            stringOffset = BitConverter.ToInt32(bytes, 48);

            if (stringSize > 0 && stringOffset > 0)
            {
                // Taken from the dwSubscriberNumber size and offset pair, the last one in
                // LINEGENERALINFO.
                _subscriberID = Encoding.Unicode.GetString(bytes, stringOffset, stringSize);
                _subscriberID = _subscriberID.Substring(0, _subscriberID.IndexOf('\0'));
            }


            // The line is closed before the application handle that owns it is shut down.
            NativeTapi.lineClose(hLine);
            NativeTapi.lineShutdown(hLineApp);

        }

        /// <summary>
        /// Native telephony entry points; each returns an int that the caller treats as success
        /// only when it is 0.
        /// </summary>
        class NativeTapi
        {
            [DllImport("coredll")]
            public static extern int lineClose(IntPtr hLine);
            [DllImport("cellcore")]
            public static extern int lineGetGeneralInfo(IntPtr hLine, byte[] bytes);
            [DllImport("coredll")]
            public static extern int lineGetAddressCaps(IntPtr hLineApp, int dwDeviceID, int dwAddressID, int dwAPIVersion, int dwExtVersion, byte[] lpAddressCaps);
            [DllImport("coredll")]
            public static extern int lineInitializeEx(out IntPtr lpm_hLineApp, IntPtr hInstance,
                    IntPtr lpfnCallback, string lpszFriendlyAppName, out int lpdwNumDevs, ref int lpdwAPIVersion,
                    ref LINEINITIALIZEEXPARAMS lpLineInitializeExParams);
            [DllImport("coredll")]
            public static extern int lineNegotiateAPIVersion(IntPtr m_hLineApp, int dwDeviceID,
                    int dwAPILowVersion, int dwAPIHighVersion, out int lpdwAPIVersion,
                    out LINEEXTENSIONID lpExtensionID);
            [DllImport("coredll")]
            public static extern int lineOpen(IntPtr m_hLineApp, int dwDeviceID, out IntPtr lphLine,
                    int dwAPIVersion, int dwExtVersion, IntPtr dwCallbackInstance, int dwPrivileges,
                    int dwMediaModes, IntPtr lpCallParams);
            [DllImport("coredll")]
            public static extern int lineShutdown(IntPtr m_hLineApp);
        }
        /// <summary>
        /// Passed by ref to lineInitializeEx, so the field order and sizes here set the marshaled
        /// layout the native call reads.
        /// </summary>
        struct LINEINITIALIZEEXPARAMS
        {
            public uint dwTotalSize;
            public uint dwNeededSize;
            public uint dwUsedSize;
            public uint dwOptions;
            public IntPtr hEvent;
            public IntPtr hCompletionPort;
            public uint dwCompletionKey;
        }
        /// <summary>
        /// Filled by lineNegotiateAPIVersion through its out parameter.
        /// </summary>
        struct LINEEXTENSIONID
        {
            public IntPtr dwExtensionID0;
            public IntPtr dwExtensionID1;
            public IntPtr dwExtensionID2;
            public IntPtr dwExtensionID3;
        }
        /// <summary>
        /// Used only for Marshal.SizeOf. The fields are read by hand-coded byte offsets in
        /// GetDeviceInfo, so any change to their order or types must be matched there.
        /// </summary>
        struct LINEGENERALINFO
        {
            public Int32 dwTotalSize;
            public Int32 dwNeededSize;
            public Int32 dwUsedSize;
            public Int32 dwManufacturerSize;
            public Int32 dwManufacturerOffset;
            public Int32 dwModelSize;
            public Int32 dwModelOffset;
            public Int32 dwRevisionSize;
            public Int32 dwRevisionOffset;
            public Int32 dwSerialNumberSize;
            public Int32 dwSerialNumberOffset;
            public Int32 dwSubscriberNumberSize;
            public Int32 dwSubscriberNumberOffset;
        }

    }
}
#endregion
