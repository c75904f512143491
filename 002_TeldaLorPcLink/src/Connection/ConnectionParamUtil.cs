/*
 * Finds connection parameters for attached meters and throws ConnectionParamNotFoundException when
 * a search fails. Serial ports are found by asking WMI's Win32_PnPEntity for the one device whose
 * caption contains a vendor string and "(COM". The port name is then read from that caption. For
 * RS-232, vendors are tried in array order, and then each defined baud rate is probed by opening
 * an RS232Connection and calling ConnectMeter, disconnecting every time. The Bluetooth search
 * fixes the rate at 19200 and only checks that the connection can be constructed. The HID search
 * tries each stored VID/PID pair until one connects. The only shared state is the static read-only
 * lookup tables.
 */
using System;
using System.Management;
using System.IO.Ports;
using TeldaLor.PcLink.Exceptions;


namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// <para>自動偵測連線類型的工具，用來找尋合適的 connection 設定</para>
    /// <para>RS-232 連線方式：依序偵測 Prolific、Silicon、TeldaLor 開頭的設備; 其次是 BaudRate</para>
    /// <para>當不存在以上條件時，會拋出不存在的 exception</para>
    /// </summary>
    public static class ConnectionParamUtil
    {

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(ConnectionParamUtil));

        /// <summary>
        /// 要偵測的 rs-232 的驅動器
        /// </summary>
        private static readonly string[] rs232VendorNames = { "Prolific", "Silicon", "TeldaLor" };
        /// <summary>
        /// This is the same string as the second RS-232 vendor, so both searches match the same
        /// captions.
        /// </summary>
        private static readonly string btVendorName = "Silicon";
        /// <summary>
        /// The VID/PID pairs are tried in this order, and the first one whose connection succeeds
        /// is returned.
        /// </summary>
        private static readonly TeldalorMeterHID[] supportedHIDs = { new TeldalorMeterHID(0x10C4, 0xEA80), new TeldalorMeterHID(0x15E4, 0x0170), new TeldalorMeterHID(0x15E4, 0x0171) };

        /// <summary>
        /// 自動偵測 RS232 連線參數，主要是找到 Port Name，會同時給予猜測的 BaudRate
        /// </summary>
        /// <param name="portName">回傳連接的 port name</param>
        /// <param name="baudRate">回傳 baud rate</param>
        public static void DetectRS232Param(ref string portName, ref BaudRateType baudRate)
        {
            // The first vendor whose query yields exactly one port wins. When a query finds no
            // port or several ports it throws, and the loop logs that and moves on to the next
            // vendor.
            for (int vendorNameIdx = 0; vendorNameIdx < rs232VendorNames.Length; vendorNameIdx++)
            {
                try
                {
                    portName = QuerySerialPortName(rs232VendorNames[vendorNameIdx]);
                }
                catch (Exception ex)
                {
                    log.Debug(ex.Message);
                    continue;
                }
                // This line is reached only when the query returned a name, so no later vendor is
                // searched.
                break;
            }

            //大部分的血壓計，和 3215(9600), 3262(19200) --> 連線後均會被設成 115200
            if (portName == null)
                throw new ConnectionParamNotFoundException();

            //進行猜測 BaudRate，從列舉的最後一個開始往前嘗試
            BaudRateType[] baudRateTypes = ((BaudRateType[])Enum.GetValues(typeof(BaudRateType)));
            // Enum.GetValues returns the members sorted by value (0, 9600, 19200), so walking
            // backwards tries 19200 first, then 9600, and skips NotDefined.
            for (int baudRateIdx = baudRateTypes.Length - 1; baudRateIdx >= 0; --baudRateIdx)
            {
                if (baudRateTypes[baudRateIdx] == BaudRateType.NotDefined)
                    continue;

                RS232Connection rs232Conn = null;

                try
                {
                    // A constructor or connect failure lands in the catch, is logged, and the next
                    // lower rate is tried.
                    rs232Conn = new RS232Connection(portName, baudRateTypes[baudRateIdx]);
                    if (rs232Conn.ConnectMeter())
                    {
                        // baudRate is written only here. The NotDefined check after the loop can
                        // report failure only when the caller passed NotDefined in.
                        baudRate = baudRateTypes[baudRateIdx];
                        break;
                    }
                }
                catch (Exception ex)
                {
                    log.Debug(ex.Message);
                }
                finally
                {
                    if (rs232Conn != null)
                    {
                        // Disconnecting in finally releases the port before the next rate is tried
                        // or the method returns, including after a success or an exception.
                        rs232Conn.DisconnectMeter();
                    }
                }

            }

            //Ap 拿到 null，表示沒有辦法偵測到，叫出自己寫的 exception
            if (baudRate == BaudRateType.NotDefined)
                throw new ConnectionParamNotFoundException();
        }

        /// <summary>
        /// 自動偵測藍牙芽節的量測設備並回傳 port name 和 baudrate
        /// </summary>
        /// <param name="portName"></param>
        /// <param name="baudRate"></param>
        public static void DetectStollmannBTParam(ref string portName, ref BaudRateType baudRate)
        {
            try
            {
                portName = QuerySerialPortName(btVendorName);
            }
            catch (Exception ex)
            {
                // The lookup's own exception type and its stack are replaced by
                // ConnectionParamNotFoundException, which keeps only the message.
                throw new ConnectionParamNotFoundException(ex.Message);
            }

            // No rate is probed here; 19200 is assigned before the connection check and stays in
            // the ref argument even if that check throws.
            baudRate = BaudRateType.BR19200;
            try
            {
                // Constructing the connection is the only check made, and the object is not kept.
                // Any constructor exception becomes ConnectionParamNotFoundException.
                StollmannBluetoothConnection btConn = new StollmannBluetoothConnection(portName, baudRate);
            }
            catch (Exception ex)
            {
                throw new ConnectionParamNotFoundException(ex.Message);
            }
        }

        /// <summary>
        /// Tries each pair in supportedHIDs at 19200 and writes the first pair whose ConnectMeter
        /// returns true into the ref arguments. It throws ConnectionParamNotFoundException if none
        /// connects.
        /// </summary>
        public static void DetectSiliconLabHIDParam(ref ushort meterVID, ref ushort meterPID)
        {
            bool matchSupportedHID = false;

            foreach (TeldalorMeterHID supportedHID in supportedHIDs)
            {
                try
                {
                    SiliconLabHIDConnection hidConnection = new SiliconLabHIDConnection(supportedHID.MeterVID, supportedHID.MeterPID, BaudRateType.BR19200);

                    if (hidConnection.ConnectMeter())
                    {
                        // The connection is closed before the IDs are reported, so the caller
                        // opens its own.
                        hidConnection.DisconnectMeter();
                        meterVID = supportedHID.MeterVID;
                        meterPID = supportedHID.MeterPID;
                        matchSupportedHID = true;
                        break;
                    }
                }
                catch (Exception ex)
                {
                    // A pair that throws or fails to connect is logged and skipped, and the
                    // outputs keep their previous values.
                    log.Debug(ex.Message);
                }
            }

            if (!matchSupportedHID)
                throw new ConnectionParamNotFoundException();
        }

        /// <summary>
        /// Returns the COM name of the single matching device. It throws
        /// ManySerialPortFoundException when several devices match and SerialPortNotFoundException
        /// when none do.
        /// </summary>
        private static string QuerySerialPortName(String hardwareVendorName)
        {
            //搜尋所有電腦中識別出來的硬體清單
            using (ManagementObjectSearcher deviceManager = new ManagementObjectSearcher(@"root\CIMV2", "SELECT * FROM Win32_PnPEntity " +
                                                                                   " WHERE Caption LIKE '%" + hardwareVendorName.Trim() + "%' " +
                                                                                   "   AND Caption LIKE '%(COM%'"))
            using (ManagementObjectCollection deviceCollections = deviceManager.Get())
            {
                // Several matches are rejected rather than guessed between, so the caller's vendor
                // loop moves to its next vendor.
                if (deviceCollections.Count > 1)
                    throw new ManySerialPortFoundException("found " + deviceCollections.Count + " matched serial ports");

                if (deviceCollections.Count == 1)
                {
                    log.Debug("found [" + hardwareVendorName + "] rs232 device");
                    foreach (ManagementObject obj in deviceCollections)
                    {
                        string deviceCaption = obj["Caption"].ToString().Trim();
                        log.Debug("deviceCaption : " + deviceCaption);
                        int comIndex = deviceCaption.IndexOf("(COM");
                        //Prolific USB-to-Serial Comm Port (COM3)
                        return deviceCaption.Substring(comIndex).Replace("(", "").Replace(")", "");
                    }
                }
            }

            // This is reached when the query matched no device.
            throw new SerialPortNotFoundException("not found [" + hardwareVendorName + "] rs232 device");
        }

        /// <summary>
        /// A VID/PID pair that is set once in the constructor and exposed read-only.
        /// </summary>
        private class TeldalorMeterHID
        {
            private ushort meterVID = 0;
            private ushort meterPID = 0;

            public TeldalorMeterHID(ushort meterVID, ushort meterPID)
            {
                this.meterVID = meterVID;
                this.meterPID = meterPID;
            }

            public ushort MeterVID
            {
                get { return meterVID; }
            }

            public ushort MeterPID
            {
                get { return meterPID; }
            }
        }
    }
}
