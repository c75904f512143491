/*
 * Carries the connection's bytes over a SerialPort set to 8 data bits, no parity and one stop bit.
 * ConnectMeter opens the port; Send writes whatever AbstractConnection's exchange hands it, one
 * byte per call. Receive reads until the requested count has arrived, and turns a read timeout
 * into null so the exchange retries.
 */
using System;
using System.IO.Ports;

namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// RS-232 連線，經由 SerialPort (8 data bits, no parity, one stop bit)
    /// </summary>
    public class RS232Connection : AbstractConnection
    {
        private readonly SerialPort serialPort;

        public RS232Connection(string portName, BaudRateType baudRate)
        {
            serialPort = new SerialPort(portName, (int)baudRate, Parity.None, 8, StopBits.One);
        }

        public override bool ConnectMeter()
        {
            if (!serialPort.IsOpen)
                serialPort.Open();
            return serialPort.IsOpen;
        }

        public override void DisconnectMeter()
        {
            if (serialPort.IsOpen)
                serialPort.Close();
        }

        protected override void Send(byte[] bytes)
        {
            serialPort.Write(bytes, 0, bytes.Length);
        }

        protected override byte[] Receive(int length)
        {
            byte[] buffer = new byte[length];
            // Set before each read, so a value changed after construction, such as by a meter's
            // constructor, takes effect on the next reply.
            serialPort.ReadTimeout = RxTimeoutInMS;
            try
            {
                // Read may return fewer bytes than asked for, so the count advances until all
                // length bytes are in the buffer.
                for (int count = 0; count < length; )
                    count += serialPort.Read(buffer, count, length - count);
            }
            catch (TimeoutException)
            {
                // A partial reply is dropped here, so the caller only ever sees a full buffer or
                // null.
                return null;
            }
            return buffer;
        }
    }
}
