using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// <para>通用型血壓計物件，義隆的方案</para>
    /// <para>目前支援 TD-1117 and TD-2551 (2011-06-03)</para>
    /// </summary>
    public class GenBpmMeter : AbstractMeter
    {
        /// <summary>
        /// 產生一個血壓壓類型的量測物件
        /// </summary>
        /// <param name="connection"></param>
        public GenBpmMeter(AbstractConnection connection) : base(connection) { }

        /// <summary>
        /// 產生一個血壓類型的量測物件
        /// </summary>
        /// <param name="connection">連線方式</param>
        /// <param name="txOneByteDelayInMs">一個 byte 與一個 byte 傳輸之間，要停頓的時間 (ms)</param>
        /// <param name="txCommandDelayInMs">一個命令與一個命令之間的傳輸，要停頓的時間 (ms)</param>
        /// <param name="rxTimeoutInMS">timeout in ms</param>
        /// <param name="retryTimes">重試次數</param>
        public GenBpmMeter(AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes) { }

        /// <summary>
        /// 取得量測資料
        /// </summary>
        /// <param name="recIndex">量測資料索引值，由 TxCmd.GetRecordAmount取得要取幾筆</param>
        /// <param name="userNo">哪個使用者的資料(3018才需要)</param>
        /// <returns></returns>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            // The index is sent low byte first. A value of 0xFF or less goes in the low byte with
            // a high byte of 0.
            int lowByte = 0;
            int highByte = 0;
            if (recIndex > 0xff)
            {
                lowByte = recIndex & 0xff;
                highByte = recIndex >> 8;
            }
            else
            {
                lowByte = recIndex;
            }
            //把所有的 meter user no 設定成 0
            if (IsSingleUserMeter())
            {
                // A single-user meter always gets user 0.
                userNo = MeterUserNo.CurrentUser;
            }

            //51 25 n 00 00 userNo A3 => 得到 trx25_realdata
            //51 26 n 00 00 userNo A3 => 得到 trx26_realdata
            byte[] rx25Data = connection.SendAndReceive(new byte[] { 0x51, 0x25, (byte)lowByte, (byte)highByte, 0x00, (byte)userNo, 0xa3 }, 8);
            // Reply bytes 2 to 5 of RX25 and then RX26 are joined, in that order, into the 8-byte
            // record that BloodPressure decodes.
            byte[] rx26Data = connection.SendAndReceive(new byte[] { 0x51, 0x26, (byte)lowByte, (byte)highByte, 0x00, (byte)userNo, 0xa3 }, 8);

            byte[] rx25And26Data = new byte[8];
            rx25And26Data[0] = rx25Data[2];
            rx25And26Data[1] = rx25Data[3];
            rx25And26Data[2] = rx25Data[4];
            rx25And26Data[3] = rx25Data[5];

            rx25And26Data[4] = rx26Data[2];
            rx25And26Data[5] = rx26Data[3];
            rx25And26Data[6] = rx26Data[4];
            rx25And26Data[7] = rx26Data[5];

            return new BloodPressure(rx25And26Data);
        }
    }
}
