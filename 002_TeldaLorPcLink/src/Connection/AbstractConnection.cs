using System.Threading;
using TeldaLor.PcLink.Exceptions;
using TeldaLor.PcLink.Meter;

namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// <para>連線方式的基底類別：開啟連線，送出命令並讀回固定長度的回覆</para>
    /// <para>The delays, timeout and retry count belong to the connection; a meter's constructor may set them.</para>
    /// </summary>
    public abstract class AbstractConnection
    {
        /// <summary>
        /// 一個 byte 與一個 byte 傳輸之間，要停頓的時間 (ms)
        /// </summary>
        public int TxOneByteDelayInMs { get; set; } = 1;

        /// <summary>
        /// 一個命令與一個命令之間的傳輸，要停頓的時間 (ms)
        /// </summary>
        public int TxCommandDelayInMs { get; set; } = 50;

        /// <summary>
        /// timeout in ms
        /// </summary>
        public int RxTimeoutInMS { get; set; } = 500;

        /// <summary>
        /// 重試次數
        /// </summary>
        public int RetryTimes { get; set; } = 2;

        /// <summary>
        /// Opens the port or device at the connection's baud rate and says whether it is open.
        /// </summary>
        public abstract bool ConnectMeter();

        public abstract void DisconnectMeter();

        protected abstract void Send(byte[] bytes);

        /// <summary>
        /// Reads length bytes within RxTimeoutInMS, or returns null when fewer arrive.
        /// </summary>
        protected abstract byte[] Receive(int length);

        /// <summary>
        /// Sends the command with its checksum (the low byte of the sum of its bytes) appended and
        /// returns the reply of rxLength bytes, whose last byte is checked the same way.
        /// </summary>
        public byte[] SendAndReceive(byte[] cmd, int rxLength)
        {
            byte[] frame = new byte[cmd.Length + 1];
            cmd.CopyTo(frame, 0);
            frame[cmd.Length] = Checksum(cmd, cmd.Length);
            return Exchange(frame, rxLength, RetryTimes, true);
        }

        /// <summary>
        /// Sends the command as it is and returns the reply of rxLength bytes, unchecked.
        /// </summary>
        public byte[] SendAndReceiveNoChecksum(byte[] cmd, int rxLength, int retryTimes)
        {
            return Exchange(cmd, rxLength, retryTimes, false);
        }

        private byte[] Exchange(byte[] frame, int rxLength, int retryTimes, bool checkReply)
        {
            for (int attempt = 0; ; attempt++)
            {
                foreach (byte oneByte in frame)
                {
                    Send(new byte[] { oneByte });
                    Thread.Sleep(TxOneByteDelayInMs);
                }
                byte[] reply = Receive(rxLength);
                Thread.Sleep(TxCommandDelayInMs);

                if (reply != null && (!checkReply || reply[rxLength - 1] == Checksum(reply, rxLength - 1)))
                    return reply;

                if (attempt >= retryTimes)
                    throw new MeterCommandException("no valid reply to " + MeterCmdUtil.ConvertToHexString(frame)
                                                    + (reply == null ? "" : ": " + MeterCmdUtil.ConvertToHexString(reply)));
            }
        }

        private static byte Checksum(byte[] bytes, int length)
        {
            int sum = 0;
            for (int i = 0; i < length; i++)
                sum += bytes[i];
            return (byte)sum;
        }
    }
}
