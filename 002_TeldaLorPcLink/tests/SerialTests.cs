/*
 * Exercises serial-port discovery and a full meter read over RS232 without hardware. Device
 * captions are written to a list that the WMI queries answer from, and a simulated meter program
 * serves a pseudo-terminal at a path named like the port. The detection tests check that a vendor
 * or Bluetooth port is picked only when it is the single match. The read test connects, identifies
 * the model and decodes one blood-pressure record.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Exceptions;
using TeldaLor.PcLink.Meter;
using TeldaLor.PcLink.Meter.Record;
using Xunit;

namespace TeldaLor.PcLink.Tests
{
    public class SerialTests
    {
        /// <summary>
        /// Used both as the port name handed to the connection and as the path of the
        /// pseudo-terminal in the working folder.
        /// </summary>
        private const string Port = "COM7";

        /// <summary>
        /// The stand-ins' simulated meter served on a pseudo-terminal that Port, in the working folder, names.
        /// </summary>
        private sealed class PtyMeter : IDisposable
        {
            private readonly Process server;

            public PtyMeter(params string[] lines)
            {
                MeterTests.UseMeter(lines);
                // The simulated meter program is expected beside the test assembly and takes the
                // port path as its only argument.
                string program = Path.Combine(Path.GetDirectoryName(typeof(SerialTests).Assembly.Location), "meter-pty");
                server = Process.Start(new ProcessStartInfo(program, Port) { UseShellExecute = false });
                // Waits at most 100 × 50 ms, five seconds, for the pseudo-terminal path to appear;
                // the constructor returns either way.
                for (int i = 0; i < 100 && !File.Exists(Port); i++)
                    Thread.Sleep(50);
            }

            public void Dispose()
            {
                // Kills the server and waits for it to exit before deleting the path, so a later
                // PtyMeter's File.Exists wait cannot pass on a stale path.
                server.Kill();
                server.WaitForExit();
                File.Delete(Port);
            }
        }

        /// <summary>
        /// Points the WMI stand-in at a device list with these captions.
        /// </summary>
        private static void UseDevices(params string[] captions)
        {
            MeterTests.UseFile("TELDALOR_DEVICE_LIST", captions);
        }

        [Fact]
        public void DetectRS232ParamFindsTheOnlyPortOfAVendorAndABaudRate()
        {
            using (new PtyMeter("model 4222"))
            {
                UseDevices("USB Root Hub", "Prolific USB-to-Serial Comm Port (" + Port + ")");
                string portName = null;
                BaudRateType baudRate = BaudRateType.NotDefined;
                // Both values start unset and are filled through ref; 19200 baud is expected with
                // the single Prolific port.
                ConnectionParamUtil.DetectRS232Param(ref portName, ref baudRate);
                Assert.Equal(Port, portName);
                Assert.Equal(BaudRateType.BR19200, baudRate);

                // Prolific has two ports, so it is skipped for the next vendor.
                UseDevices("Prolific USB-to-Serial Comm Port (COM3)", "Prolific USB-to-Serial Comm Port (COM4)", "TeldaLor Meter Port (" + Port + ")");
                portName = null;
                ConnectionParamUtil.DetectRS232Param(ref portName, ref baudRate);
                Assert.Equal(Port, portName);
            }
        }

        [Fact]
        public void DetectRS232ParamWithoutAListedPortThrows()
        {
            UseDevices("USB Root Hub", "Prolific USB-to-Serial Bridge");
            string portName = null;
            BaudRateType baudRate = BaudRateType.NotDefined;

            // Neither caption names a port in parentheses, so no port can be taken from the list.
            Assert.Throws<ConnectionParamNotFoundException>(() => ConnectionParamUtil.DetectRS232Param(ref portName, ref baudRate));
        }

        [Fact]
        public void DetectStollmannBTParamFindsTheBluetoothPort()
        {
            UseDevices("Silicon Labs Bluetooth Serial Port (COM12)");
            string portName = null;
            BaudRateType baudRate = BaudRateType.NotDefined;
            ConnectionParamUtil.DetectStollmannBTParam(ref portName, ref baudRate);
            Assert.Equal("COM12", portName);
            Assert.Equal(BaudRateType.BR19200, baudRate);

            // Two matching Bluetooth ports make the choice ambiguous, so detection throws even
            // though portName still holds COM12 from the first call.
            UseDevices("Silicon Labs Bluetooth Serial Port (COM12)", "Silicon Labs Bluetooth Serial Port (COM13)");
            Assert.Throws<ConnectionParamNotFoundException>(() => ConnectionParamUtil.DetectStollmannBTParam(ref portName, ref baudRate));
        }

        [Fact]
        public void MeterIsReadOverRS232()
        {
            // The record line is the eight-byte blood-pressure layout with type bits 0, and hex
            // 78, 50, 48 are 120, 80 and 72.
            using (new PtyMeter("model 4222", "A5 18 07 09 78 50 48 00"))
            {
                RS232Connection connection = new RS232Connection(Port, BaudRateType.BR19200);
                Assert.True(connection.ConnectMeter());
                try
                {
                    AbstractMeter meter = MeterManager.GetConnectedMeter(connection);
                    Assert.IsType<Td4222>(meter);
                    Assert.Equal(1, meter.GetRecordAmount(MeterUserNo.User1));
                    BloodPressure record = Assert.IsType<BloodPressure>(meter.GetRecord(0, MeterUserNo.User1));
                    Assert.Equal(new[] { 120, 80, 72 }, new[] { record.Systolic, record.Diastolic, record.Pulse });
                }
                finally
                {
                    // Disconnecting in finally closes the port even when an assertion fails, and
                    // it happens before the using block kills the meter server.
                    connection.DisconnectMeter();
                }
            }
        }
    }
}
