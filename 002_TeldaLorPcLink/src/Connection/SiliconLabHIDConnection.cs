/*
 * Drives a Silicon Labs HID-to-UART device through native calls into SLABHIDtoUART.dll.
 * ConnectMeter counts the devices with the VID/PID, opens the first one, and sets the baud rate,
 * 8N1 framing, no flow control and the read and write timeouts. A failure at any step closes the
 * handle and returns false. Send and Receive then move the exchange's bytes over the open handle,
 * and a failed or short read comes back as null so AbstractConnection retries. The handle is the
 * only state: ConnectMeter sets it and DisconnectMeter clears it.
 */
using System;
using System.Runtime.InteropServices;

namespace TeldaLor.PcLink.Connection
{
    /// <summary>
    /// <para>Silicon Labs HID-to-UART (CP2110) 連線，經由 SLABHIDtoUART.dll</para>
    /// </summary>
    public class SiliconLabHIDConnection : AbstractConnection
    {
        /// <summary>
        /// Status code the native calls return on success; ConnectMeter and Receive compare results
        /// against it.
        /// </summary>
        private const int HID_UART_SUCCESS = 0x00;
        /// <summary>
        /// UART settings for HidUart_SetUartConfig: 8 data bits, no parity, one stop bit, the same
        /// framing RS232Connection uses.
        /// </summary>
        private const byte HID_UART_EIGHT_DATA_BITS = 0x03;
        private const byte HID_UART_NO_PARITY = 0x00;
        private const byte HID_UART_SHORT_STOP_BIT = 0x00;
        private const byte HID_UART_NO_FLOW_CONTROL = 0x00;
        /// <summary>
        /// Write timeout for HidUart_SetTimeouts; the read timeout comes from RxTimeoutInMS
        /// instead.
        /// </summary>
        private const uint WriteTimeoutInMs = 1000;

        private readonly ushort meterVID;
        private readonly ushort meterPID;
        private readonly BaudRateType baudRate;
        /// <summary>
        /// Native handle, IntPtr.Zero while closed; DisconnectMeter checks it, so calling it twice
        /// closes only once.
        /// </summary>
        private IntPtr device = IntPtr.Zero;

        public SiliconLabHIDConnection(ushort meterVID, ushort meterPID, BaudRateType baudRate)
        {
            this.meterVID = meterVID;
            this.meterPID = meterPID;
            this.baudRate = baudRate;
        }

        /// <summary>
        /// Opens the first device with this VID/PID and sets its UART to the baud rate, 8N1.
        /// </summary>
        public override bool ConnectMeter()
        {
            uint numDevices = 0;
            // A failed count or zero devices returns false before any open, and ConnectionManager
            // then hands back null.
            if (HidUart_GetNumDevices(ref numDevices, meterVID, meterPID) != HID_UART_SUCCESS || numDevices == 0)
                return false;

            IntPtr opened = IntPtr.Zero;
            // Device index 0 picks the first matching device when several share the VID/PID.
            if (HidUart_Open(ref opened, 0, meterVID, meterPID) != HID_UART_SUCCESS)
                return false;
            // Stored only after the open succeeded, so a failed open leaves the field at
            // IntPtr.Zero.
            device = opened;

            // The BaudRateType value itself is passed as the rate, as RS232Connection also does.
            if (HidUart_SetUartConfig(device, (uint)baudRate, HID_UART_EIGHT_DATA_BITS, HID_UART_NO_PARITY, HID_UART_SHORT_STOP_BIT, HID_UART_NO_FLOW_CONTROL) != HID_UART_SUCCESS
                || HidUart_SetTimeouts(device, (uint)RxTimeoutInMS, WriteTimeoutInMs) != HID_UART_SUCCESS)
            {
                // Closes the half-configured handle, so a failed setup leaves no device open.
                DisconnectMeter();
                return false;
            }
            return true;
        }

        public override void DisconnectMeter()
        {
            if (device != IntPtr.Zero)
            {
                HidUart_Close(device);
                device = IntPtr.Zero;
            }
        }

        protected override void Send(byte[] bytes)
        {
            uint written = 0;
            HidUart_Write(device, bytes, (uint)bytes.Length, ref written);
        }

        protected override byte[] Receive(int length)
        {
            byte[] buffer = new byte[length];
            uint read = 0;
            // A failed read or fewer than length bytes both give null, which AbstractConnection's
            // exchange treats as no reply and retries.
            if (HidUart_Read(device, buffer, (uint)length, ref read) != HID_UART_SUCCESS || read != length)
                return null;
            return buffer;
        }

        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_GetNumDevices(ref uint numDevices, ushort vid, ushort pid);

        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_Open(ref IntPtr device, uint deviceNum, ushort vid, ushort pid);

        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_Close(IntPtr device);

        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_SetUartConfig(IntPtr device, uint baudRate, byte dataBits, byte parity, byte stopBits, byte flowControl);

        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_SetTimeouts(IntPtr device, uint readTimeout, uint writeTimeout);

        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_Write(IntPtr device, byte[] buffer, uint numBytesToWrite, ref uint numBytesWritten);

        /// <summary>
        /// [Out] makes the marshaller copy the bytes written by the native call back into the
        /// managed buffer.
        /// </summary>
        [DllImport("SLABHIDtoUART.dll")]
        private static extern int HidUart_Read(IntPtr device, [Out] byte[] buffer, uint numBytesToRead, ref uint numBytesRead);
    }
}
