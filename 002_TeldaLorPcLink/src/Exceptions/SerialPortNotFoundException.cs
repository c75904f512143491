/*
 * Exception carrying only a message, for when no serial port of the vendor is found.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    /// <summary>
    /// 找不到該廠商的 serial port
    /// </summary>
    public class SerialPortNotFoundException : Exception
    {
        public SerialPortNotFoundException(string message)
            : base(message)
        {

        }
    }
}
