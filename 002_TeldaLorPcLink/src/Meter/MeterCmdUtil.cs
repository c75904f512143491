using System;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// 量測命令與資料的工具
    /// </summary>
    public static class MeterCmdUtil
    {
        /// <summary>
        /// Bytes as hex pairs separated by spaces, for example "51 25 00"; null gives "".
        /// </summary>
        public static string ConvertToHexString(byte[] bytes)
        {
            return bytes == null ? "" : BitConverter.ToString(bytes).Replace('-', ' ');
        }

        /// <summary>
        /// Four bytes of date and time: day in bits 0-4 and the month's low bits in bits 5-7 of the
        /// first; the month's bit 3 in bit 0 and the year after 2000 in bits 1-7 of the second; then
        /// the minute and the hour.
        /// </summary>
        internal static DateTime ToDateTime(byte[] bytes, int offset)
        {
            int day = bytes[offset] & 0x1f;
            int month = (bytes[offset] >> 5) + ((bytes[offset + 1] & 0x1) << 3);
            int year = (bytes[offset + 1] >> 1) + 2000;

            return new DateTime(year, month, day, bytes[offset + 3] & 0x1f, bytes[offset + 2] & 0x3f, 0);
        }

        internal static byte[] ToDateTimeBytes(DateTime dateTime)
        {
            return new byte[] { (byte)(dateTime.Day | (dateTime.Month << 5)), (byte)((dateTime.Month >> 3) | ((dateTime.Year - 2000) << 1)),
                                (byte)dateTime.Minute, (byte)dateTime.Hour };
        }
    }
}
