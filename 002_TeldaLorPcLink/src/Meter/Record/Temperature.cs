using System;

namespace TeldaLor.PcLink.Meter.Record
{
    /// <summary>
    /// <para>Temperature 類別，IRT 量測時間</para>
    /// </summary>
    public class Temperature : AbstractRecord
    {
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(typeof(Temperature));

        private decimal objectTemperature;
        private decimal ambientTemperature;
        private TemperatureType objectType;

        /// <summary>
        /// 產生一個 Temperature
        /// </summary>
        /// <param name="measureDateTime">測量時間</param>
        /// <param name="objectTemperature">目標溫度</param>
        /// <param name="ambientTemperature">環境溫度</param>
        /// <param name="objectType">目標類型</param>
        public Temperature(DateTime measureDateTime, decimal objectTemperature, decimal ambientTemperature, TemperatureType objectType)
        {
            this.measureDateTime = measureDateTime;
            this.objectTemperature = objectTemperature;
            this.ambientTemperature = ambientTemperature;
            this.objectType = objectType;
        }

        /// <summary>
        /// 產生一個 IRT Temperature 物件
        /// </summary>
        /// <param name="rx25Andrx26DataBytes">從 RX25 或 RX26 讀到的 8 個 bytes 資料</param>
        public Temperature(byte[] rx25Andrx26DataBytes)
        {
            this.recordRawBytes = rx25Andrx26DataBytes;

            // Bytes 0-3 come from the RX25 reply and carry the date and time; bytes 4-7 come from
            // RX26 and carry the two temperatures. The array needs at least 8 bytes.
            int theDay = (rx25Andrx26DataBytes[0] & 0x1f);
            // The month is split across bytes: the top 3 bits of byte 0 are its low bits and bit 0
            // of byte 1 is bit 3. For example, byte0=0xA5 and byte1=0x18 give day 5, month 5 and
            // year 2012.
            int theMonth = ((rx25Andrx26DataBytes[0] >> 5) + ((rx25Andrx26DataBytes[1] & 0x1) << 3));
            // The year is stored as a 7-bit offset from 2000, so it covers 2000 to 2127.
            int theYear = ((rx25Andrx26DataBytes[1] >> 1)) + 2000;
            int theMinute = (rx25Andrx26DataBytes[2] & 0x3f);
            int theHour = (rx25Andrx26DataBytes[3] & 0x1f);

            // An out-of-range field, such as a month of 0 or 13, makes the DateTime constructor
            // throw ArgumentOutOfRangeException. Seconds are not stored, so they are always 0.
            this.measureDateTime = new DateTime(theYear, theMonth, theDay, theHour, theMinute, 0);
            // Little-endian tenths of a degree: byte4=0x6F and byte5=0x01 give 367, which is 36.7.
            this.objectTemperature = (decimal)((rx25Andrx26DataBytes[5]) * 256 + (rx25Andrx26DataBytes[4])) / 10;
            this.ambientTemperature = (decimal)((rx25Andrx26DataBytes[7]) * 256 + (rx25Andrx26DataBytes[6])) / 10;
            // The top two bits of byte 2 select the object type, so the value is always 0 to 3 and
            // the default branch cannot be reached.
            switch ((rx25Andrx26DataBytes[2] & 0xc0) / 0x40)
            {
                case 0:
                    this.objectType = TemperatureType.Ear;
                    break;

                case 1:
                    this.objectType = TemperatureType.Forehead;
                    break;

                case 2:
                    this.objectType = TemperatureType.Undefine1;
                    break;

                case 3:
                    this.objectType = TemperatureType.Undefine2;
                    break;

                default:
                    this.objectType = TemperatureType.Ear;
                    break;
            }
        }

        /// <summary>
        /// 取得溫度設備
        /// </summary>
        public TemperatureType ObjectType
        {
            get
            {
                return this.objectType;
            }
        }

        /// <summary>
        /// 取得目標溫度
        /// </summary>
        public decimal ObjectTemperature
        {
            get
            {
                return this.objectTemperature;
            }
        }

        /// <summary>
        /// 取得環境溫度
        /// </summary>
        public decimal AmbientTemperature
        {
            get
            {
                return this.ambientTemperature;
            }
        }

        public override string ToString()
        {
            return "MeasureTime:" + MeasureDateTime + ",ObjectTemperature:" + ObjectTemperature + ",AmbientTemperature:" + AmbientTemperature
                    + ",ObjectType:" + ObjectType + ",RawData:" + MeterCmdUtil.ConvertToHexString(recordRawBytes);
        }
    }
}
