using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;
using TeldaLor.PcLink.Exceptions;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// <para>通用型溫度型計物件，義隆的方案</para>
    /// <para>目前支援 TD-1119 and TD-1117 (2011-09-09)</para>
    /// </summary>
    public class GenIrtMeter : AbstractMeter
    {
        /// <summary>
        /// 產生一個體溫類型的量測物件
        /// </summary>
        /// <param name="connection"></param>
        public GenIrtMeter(AbstractConnection connection) : base(connection) { }

        /// <summary>
        /// 產生一個體溫類型的量測物件
        /// </summary>
        /// <param name="connection">連線方式</param>
        /// <param name="txOneByteDelayInMs">一個 byte 與一個 byte 傳輸之間，要停頓的時間 (ms)</param>
        /// <param name="txCommandDelayInMs">一個命令與一個命令之間的傳輸，要停頓的時間 (ms)</param>
        /// <param name="rxTimeoutInMS">timeout in ms</param>
        /// <param name="retryTimes">重試次數</param>
        public GenIrtMeter(AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes) : base(connection, txOneByteDelayInMs, txCommandDelayInMs, rxTimeoutInMS, retryTimes) { }

        /// <summary>
        /// 取得量測資料
        /// </summary>
        /// <param name="recIndex">量測資料索引值，由 TxCmd.GetRecordAmount取得要取幾筆</param>
        /// <param name="userNo">哪個使用者的資料(3018才需要)</param>
        /// <returns></returns>
        public override AbstractRecord GetRecord(int recIndex, MeterUserNo userNo)
        {
            // An index is sent as a little-endian 16-bit pair. For example, 0x012C is sent as low
            // byte 0x2C and high byte 0x01. The shift is unmasked, so an index above 0xFFFF is
            // truncated by the byte cast.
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
                // A single-user meter expects 0 in the user byte, whatever the caller passes.
                userNo = MeterUserNo.CurrentUser;
            }

            //叫出時間的 command
            //51 25 14 00 00 00 A3
            //51 25 15 00 00 00 A3
            //51 25 13 00 00 00 A3
            //51 25 12 00 00 00 A3
            //51 25 11 00 00 00 A3
            //51 25 10 00 00 00 A3
            //51 25 09 00 00 00 A3
            //51 25 08 00 00 00 A3
            //51 25 07 00 00 00 A3
            //51 25 06 00 00 00 A3
            //51 25 05 00 00 00 A3
            //51 25 04 00 00 00 A3
            //51 25 03 00 00 00 A3
            //51 25 02 00 00 00 A3
            //51 25 01 00 00 00 A3
            //51 25 00 00 00 00 A3

            //叫出目表溫度與環境溫度的 command
            //51 26 13 00 00 00 A3
            //51 26 12 00 00 00 A3
            //51 26 11 00 00 00 A3
            //51 26 10 00 00 00 A3
            //51 26 09 00 00 00 A3
            //51 26 08 00 00 00 A3
            //51 26 07 00 00 00 A3
            //51 26 06 00 00 00 A3
            //51 26 05 00 00 00 A3
            //51 26 04 00 00 00 A3
            //51 26 03 00 00 00 A3
            //51 26 02 00 00 00 A3
            //51 26 01 00 00 00 A3
            //51 26 00 00 00 00 A3
            //51 26 15 00 00 00 A3

            byte[] rx25Data = connection.SendAndReceive(new byte[] { 0x51, 0x25, (byte)lowByte, (byte)highByte, 0x00, (byte)userNo, 0xa3 }, 8);
            // RX25 must be read before RX26. Only payload bytes 2 to 5 of each 8-byte reply are
            // kept.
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

            // Four bytes of time from RX25 and four bytes of temperature from RX26 form the 8-byte
            // layout that the Temperature constructor decodes.
            return new Temperature(rx25And26Data);
        }
    }
}
