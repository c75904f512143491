namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// Stollmann 藍牙連線：藍牙的序列埠 (SPP)，與 RS-232 同樣的方式傳輸
    /// </summary>
    public class StollmannBluetoothConnection : RS232Connection
    {
        public StollmannBluetoothConnection(string portName, BaudRateType baudRate) : base(portName, baudRate) { }
    }
}
