using System;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Meter.Record;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// <para>量測設備的基底類別</para>
    /// <para>A command is 7 bytes: 51 cmd d0 d1 d2 d3 A3; the connection appends its checksum. A reply
    /// is 8 bytes, with its data in bytes 2 to 5.</para>
    /// </summary>
    public abstract class AbstractMeter
    {
        private const byte CmdDateTime = 0x23;
        private const byte CmdModelNo = 0x24;
        private const byte CmdRecordDateTime = 0x25;
        private const byte CmdRecordValue = 0x26;
        private const byte CmdRecordAmount = 0x2b;
        private const byte CmdSetDateTime = 0x33;
        private const byte CmdClearRecords = 0x52;

        protected AbstractConnection connection;

        /// <summary>
        /// 產生量測物件，使用連線原本的傳輸設定
        /// </summary>
        /// <param name="connection">連線方式</param>
        public AbstractMeter(AbstractConnection connection)
        {
            this.connection = connection;
        }

        /// <summary>
        /// 產生量測物件，並設定連線的傳輸時間與重試次數
        /// </summary>
        /// <param name="connection">連線方式</param>
        /// <param name="txOneByteDelayInMs">一個 byte 與一個 byte 傳輸之間，要停頓的時間 (ms)</param>
        /// <param name="txCommandDelayInMs">一個命令與一個命令之間的傳輸，要停頓的時間 (ms)</param>
        /// <param name="rxTimeoutInMS">timeout in ms</param>
        /// <param name="retryTimes">重試次數</param>
        public AbstractMeter(AbstractConnection connection, int txOneByteDelayInMs, int txCommandDelayInMs, int rxTimeoutInMS, int retryTimes)
            : this(connection)
        {
            connection.TxOneByteDelayInMs = txOneByteDelayInMs;
            connection.TxCommandDelayInMs = txCommandDelayInMs;
            connection.RxTimeoutInMS = rxTimeoutInMS;
            connection.RetryTimes = retryTimes;
        }

        public bool Connect()
        {
            return connection.ConnectMeter();
        }

        public void Disconnect()
        {
            connection.DisconnectMeter();
        }

        /// <summary>
        /// The model number is a little-endian word in the reply, named "Td" and four digits in
        /// MeterType; a number with no member makes Enum.Parse throw ArgumentException.
        /// </summary>
        public virtual MeterType GetMeterType()
        {
            byte[] rxData = Command(CmdModelNo, 0, 0, 0, 0);
            string modelNo = string.Format("{0:d4}", rxData[3] * 256 + rxData[2]);

            return (MeterType)Enum.Parse(typeof(MeterType), "Td" + modelNo);
        }

        public MeterInfo GetMeterInfo()
        {
            return new MeterInfo(GetMeterType().ToString().Substring(2));
        }

        /// <summary>
        /// 取得量測資料筆數
        /// </summary>
        public virtual int GetRecordAmount(MeterUserNo userNo)
        {
            byte[] rxData = Command(CmdRecordAmount, 0, 0, 0, (byte)UserOf(userNo));
            return rxData[3] * 256 + rxData[2];
        }

        /// <summary>
        /// 取得量測資料，索引 0 是最新的一筆
        /// </summary>
        public abstract AbstractRecord GetRecord(int recIndex, MeterUserNo userNo);

        public virtual void ClearAllRecords(MeterUserNo userNo)
        {
            Command(CmdClearRecords, 0, 0, 0, (byte)UserOf(userNo));
        }

        public virtual DateTime GetDateTime()
        {
            return MeterCmdUtil.ToDateTime(Command(CmdDateTime, 0, 0, 0, 0), 2);
        }

        public virtual void SetDateTime(DateTime dateTime)
        {
            byte[] d = MeterCmdUtil.ToDateTimeBytes(dateTime);
            Command(CmdSetDateTime, d[0], d[1], d[2], d[3]);
        }

        /// <summary>
        /// Reads one word of the meter's memory; only a meter with the memory protocol has it.
        /// </summary>
        public virtual byte[] GetMemoryData(byte lowByteAddress, byte highByteAddress)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// A meter of the command protocol keeps one user's records, so user 0 is sent; a meter
        /// with several users overrides this.
        /// </summary>
        public virtual bool IsSingleUserMeter()
        {
            return true;
        }

        /// <summary>
        /// The 8 bytes of a record: data bytes of the RX25 reply (date and time), then of RX26.
        /// </summary>
        protected byte[] ReadRecordBytes(int recIndex, MeterUserNo userNo)
        {
            byte userByte = (byte)UserOf(userNo);
            byte[] rx25Data = Command(CmdRecordDateTime, (byte)(recIndex & 0xff), (byte)(recIndex >> 8), 0, userByte);
            byte[] rx26Data = Command(CmdRecordValue, (byte)(recIndex & 0xff), (byte)(recIndex >> 8), 0, userByte);

            byte[] record = new byte[8];
            Array.Copy(rx25Data, 2, record, 0, 4);
            Array.Copy(rx26Data, 2, record, 4, 4);
            return record;
        }

        private MeterUserNo UserOf(MeterUserNo userNo)
        {
            return IsSingleUserMeter() ? MeterUserNo.CurrentUser : userNo;
        }

        private byte[] Command(byte cmd, byte d0, byte d1, byte d2, byte d3)
        {
            return connection.SendAndReceive(new byte[] { 0x51, cmd, d0, d1, d2, d3, 0xa3 }, 8);
        }
    }
}
