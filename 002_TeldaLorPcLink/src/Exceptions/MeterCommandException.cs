/*
 * Exception type for meter command errors, built with or without a message passed to the Exception
 * base.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    /// <summary>
    /// <para>量測設備命令錯誤</para>
    /// <para>一般來說是發生在 RX23 時，驗證明碼時出錯</para>
    /// </summary>
    public class MeterCommandException : Exception
    {
        public MeterCommandException()
        {

        }

        public MeterCommandException(string message)
            : base(message)
        {

        }
    }
}
