namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// 建立已連線的 connection
    /// </summary>
    public static class ConnectionManager
    {
        /// <summary>
        /// A connected SiliconLabHIDConnection, or null when none opens.
        /// </summary>
        public static SiliconLabHIDConnection CreateSiliconLabHIDConnection(ushort meterVID, ushort meterPID, BaudRateType baudRate)
        {
            SiliconLabHIDConnection connection = new SiliconLabHIDConnection(meterVID, meterPID, baudRate);
            return connection.ConnectMeter() ? connection : null;
        }
    }
}
