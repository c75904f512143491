/*
 * Exception carrying only a message, for when one vendor has more than one serial port.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    /// <summary>
    /// 同一個廠商找到多個 serial port
    /// </summary>
    public class ManySerialPortFoundException : Exception
    {
        public ManySerialPortFoundException(string message)
            : base(message)
        {

        }
    }
}
