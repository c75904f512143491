/*
 * Exercises the connection and meter classes against a described meter. Most tests write the
 * meter's model, IDs or record lines to a temporary file and name it in the TELDALOR_METER_FILE
 * environment variable. They then open a SiliconLabHIDConnection and check model detection, record
 * counts and decoding, the clock round trip and clearing. A scripted connection checks reply
 * checksums with no device at all. Tests run one at a time because the environment variable is
 * shared by the whole process.
 */
using System;
using System.IO;
using System.Linq;
using TeldaLor.PcLink.Connection;
using TeldaLor.PcLink.Exceptions;
using TeldaLor.PcLink.Meter;
using TeldaLor.PcLink.Meter.Record;
using Xunit;

// The simulated meter and its setting are one per process.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TeldaLor.PcLink.Tests
{
    public class MeterTests
    {
        // 2012-05-05 09:07 and 2012-05-06 10:08, with 120 in byte 4.
        private const string OlderRecord = "A5 18 07 09 78 00 50 48";
        /// <summary>
        /// Listed after OlderRecord, and GetRecord(0) is expected to return it, so the last record
        /// line is the newest. Decoded with ToDateTime: A6 gives day 6 and month 5; 0x18 &gt;&gt; 1
        /// = 12 gives 2012; 08 is the minute and 0A the hour, 10.
        /// </summary>
        private const string NewerRecord = "A6 18 08 0A 78 00 50 48";

        /// <summary>
        /// Writes the lines to a new file and names it in the stand-ins' setting variable.
        /// </summary>
        internal static void UseFile(string variable, params string[] lines)
        {
            // A new GUID in each name keeps one test's file from ever being read by another.
            string path = Path.Combine(Path.GetTempPath(), "teldalor-" + Guid.NewGuid() + ".txt");
            File.WriteAllLines(path, lines);
            // Process-wide, which is why the assembly attribute turns off parallel test runs.
            Environment.SetEnvironmentVariable(variable, path);
        }

        /// <summary>
        /// Points the stand-in of SLABHIDtoUART.dll at a new meter file with these lines.
        /// </summary>
        internal static void UseMeter(params string[] lines)
        {
            UseFile("TELDALOR_METER_FILE", lines);
        }

        private static SiliconLabHIDConnection Connect()
        {
            // Returns null when no device opens, so every caller first describes a meter or
            // expects null.
            return ConnectionManager.CreateSiliconLabHIDConnection(0x10C4, 0xEA80, BaudRateType.BR19200);
        }

        [Fact]
        public void DetectSiliconLabHIDParamFindsThePluggedInIDs()
        {
            // The detected IDs should be exactly the ones written in the file.
            UseMeter("model 4222", "vid 15E4", "pid 0171");
            ushort vid = 0, pid = 0;

            ConnectionParamUtil.DetectSiliconLabHIDParam(ref vid, ref pid);

            Assert.Equal(new[] { 0x15E4, 0x0171 }, new[] { (int)vid, (int)pid });
        }

        [Fact]
        public void NoMeterFileGivesNoConnection()
        {
            // A path that no test creates, so no meter is described.
            Environment.SetEnvironmentVariable("TELDALOR_METER_FILE", Path.Combine(Path.GetTempPath(), "teldalor-no-meter.txt"));
            ushort vid = 0, pid = 0;

            // ConnectMeter fails, so CreateSiliconLabHIDConnection returns null instead of a
            // closed connection.
            Assert.Null(Connect());
            Assert.Throws<ConnectionParamNotFoundException>(() => ConnectionParamUtil.DetectSiliconLabHIDParam(ref vid, ref pid));
        }

        [Theory]
        [InlineData(3223, typeof(GenBpmMeter), typeof(BloodPressure))]
        [InlineData(4232, typeof(GenIrtMeter), typeof(Temperature))]
        [InlineData(4255, typeof(GenBgmMeter), typeof(BloodGlucose))]
        [InlineData(4243, typeof(Td4243), typeof(Temperature))]
        [InlineData(4223, typeof(Td4243), typeof(BloodPressure))]
        [InlineData(4222, typeof(Td4222), typeof(BloodPressure))]
        public void MeterCountsReadsSetsClockAndClears(int model, Type meterClass, Type recordClass)
        {
            // Record lines are written oldest first.
            UseMeter("model " + model, OlderRecord, NewerRecord);
            SiliconLabHIDConnection connection = Connect();
            try
            {
                // GetConnectedMeter first asks the model through a GenBpmMeter, then picks the
                // class; 3223 has no case of its own and falls to GenBpmMeter.
                AbstractMeter meter = MeterManager.GetConnectedMeter(connection);
                Assert.IsType(meterClass, meter);
                // ProjectNo is the MeterType name without "Td", e.g. Td3223 gives "3223".
                Assert.Equal(model.ToString(), meter.GetMeterInfo().ProjectNo);
                // After clearing, model 4255 is expected to report 65535, both count bytes 0xFF,
                // and the others 0.
                int emptyCount = model == 4255 ? 65535 : 0;
                Assert.Equal(model == 4255 ? 1 : 2, meter.GetRecordAmount(MeterUserNo.User1));

                // Index 0 is the newest record, NewerRecord: day 6, month 5, 2012, 10:08.
                AbstractRecord newest = meter.GetRecord(0, MeterUserNo.User1);
                Assert.IsType(recordClass, newest);
                Assert.Equal(new DateTime(2012, 5, 6, 10, 8, 0), newest.MeasureDateTime);
                Assert.Equal(new DateTime(2012, 5, 5, 9, 7, 0), meter.GetRecord(1, MeterUserNo.User1).MeasureDateTime);
                // All three decodings read 120 from byte 4 (0x78): systolic directly, glucose as
                // 0x0078, and a temperature whose ObjectTemperature is expected to be 12.0.
                decimal value = newest is BloodPressure ? ((BloodPressure)newest).Systolic
                                : newest is Temperature ? ((Temperature)newest).ObjectTemperature * 10 : ((BloodGlucose)newest).Glucose;
                Assert.Equal(120m, value);

                // ToDateTimeBytes gives 4 | 3 << 5 = 0x64, then 0 | 25 << 1 = 0x32, then minute 6
                // and hour 5; ToDateTime decodes day 4, month 3 + 0 = 3 and year 25 + 2000.
                meter.SetDateTime(new DateTime(2025, 3, 4, 5, 6, 0));
                Assert.Equal(new DateTime(2025, 3, 4, 5, 6, 0), meter.GetDateTime());

                meter.ClearAllRecords(MeterUserNo.User1);
                Assert.Equal(emptyCount, meter.GetRecordAmount(MeterUserNo.User1));
                // With no record left, the exchange gets no valid reply after RetryTimes + 1
                // attempts and throws.
                Assert.Throws<MeterCommandException>(() => meter.GetRecord(0, MeterUserNo.User1));
            }
            finally
            {
                // In finally, so the native handle is closed even when an assertion fails.
                connection.DisconnectMeter();
            }
        }

        [Fact]
        public void Td4222ReadsAFlaggedRecordAsGlucose()
        {
            // Bit 7 of byte 3 marks glucose; the top bits of byte 2 give the meal tag (1: AC).
            UseMeter("model 4225", "A5 18 47 89 78 00 00 00");
            SiliconLabHIDConnection connection = Connect();
            try
            {
                // The delays and retries are set on the already open connection, so the device
                // keeps the read timeout that ConnectMeter gave it. Byte 3 is 0x89: bit 7 marks
                // glucose, and 0x89 & 0x1f gives hour 9.
                Td4222BloodGlucose record = Assert.IsType<Td4222BloodGlucose>(new Td4222(connection, 1, 0, 500, 1).GetRecord(0, MeterUserNo.User1));

                Assert.Equal(120, record.Glucose);
                Assert.Equal(BloodGlucoseType.AC, record.BGTypeData);
                Assert.Equal(new DateTime(2012, 5, 5, 9, 7, 0), record.MeasureDateTime);
            }
            finally
            {
                connection.DisconnectMeter();
            }
        }

        [Fact]
        public void Td3018ReadsItsWrappedRingThroughMemory()
        {
            // 355 records in 351 slots: the newest is in slot 3, the oldest kept in slot 4; byte 4 numbers them.
            UseMeter(new[] { "model 3018" }.Concat(Enumerable.Range(0, 355).Select(n => "A5 18 07 09 " + (n % 256).ToString("X2") + " 50 48 00")).ToArray());
            SiliconLabHIDConnection connection = Connect();
            // At 19200 baud, the model query through GenBpmMeter is expected to get no valid reply
            // for this meter, so GetConnectedMeter throws.
            Assert.Throws<MeterCommandException>(() => MeterManager.GetConnectedMeter(connection));
            connection.DisconnectMeter();

            // The delays, timeout and retries are set before Connect, so this 500 ms read timeout
            // reaches HidUart_SetTimeouts.
            Td3018_527 meter = new Td3018_527(new SiliconLabHIDConnection(0x10C4, 0xEA80, BaudRateType.BR9600), 10, 50, 500, 1);
            Assert.True(meter.Connect());
            try
            {
                Assert.Equal(MeterType.Td3018, meter.GetMeterType());
                Assert.Equal(351, meter.GetRecordAmount(MeterUserNo.User1));
                // Index 0 is line n = 354, whose byte 4 is 354 % 256 = 98; index 350 is n = 4, the
                // oldest of the 351 lines kept (4 to 354).
                foreach (int index in new[] { 0, 3, 4, 350 })
                    Assert.Equal((354 - index) % 256, ((BloodPressure)meter.GetRecord(index, MeterUserNo.User1)).Systolic);

                meter.ClearAllRecords(MeterUserNo.User1);
                Assert.Equal(0, meter.GetRecordAmount(MeterUserNo.User1));
            }
            finally
            {
                meter.Disconnect();
            }
        }

        /// <summary>
        /// Answers every Receive with the same reply and discards whatever is sent, so the checksum
        /// check runs with no device.
        /// </summary>
        private class ScriptedConnection : AbstractConnection
        {
            private readonly byte[] reply;

            public ScriptedConnection(byte[] reply) { this.reply = reply; }
            public override bool ConnectMeter() { return true; }
            public override void DisconnectMeter() { }
            protected override void Send(byte[] bytes) { }
            /// <summary>
            /// Ignores length and returns the array itself, so changing the array between calls
            /// changes the reply.
            /// </summary>
            protected override byte[] Receive(int length) { return reply; }
        }

        [Fact]
        public void ReplyWithBadChecksumRaisesMeterCommandException()
        {
            // The first seven bytes sum to 0x1A6, so the checksum byte must be 0xA6; 0x00 fails.
            // The model word is 0x10 * 256 + 0x7E = 4222.
            byte[] reply = { 0x51, 0x24, 0x7E, 0x10, 0x00, 0x00, 0xA3, 0x00 };

            // RetryTimes 1 gives two attempts, both with the bad checksum, and then the exception.
            Assert.Throws<MeterCommandException>(() => new GenBpmMeter(new ScriptedConnection(reply), 0, 0, 10, 1).GetMeterType());
            reply[7] = 0xA6;
            // With the correct checksum the first attempt succeeds, and "Td4222" parses as
            // MeterType.Td4222.
            Assert.Equal(MeterType.Td4222, new GenBpmMeter(new ScriptedConnection(reply)).GetMeterType());
        }
    }
}
