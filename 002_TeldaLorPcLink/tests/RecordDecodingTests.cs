/*
 * Checks that the meter record classes turn raw bytes into dates and readings. Eight-byte
 * Temperature and BloodPressure records share one date block and carry their type in the high bits
 * of byte 2. Eighteen-byte Td8002QuickModeRecord records use a type byte to pick which of four
 * readings is filled in. Helper builders assemble each byte layout, so every test states only its
 * values.
 */
using System;
using TeldaLor.PcLink.Meter.Record;
using Xunit;

namespace TeldaLor.PcLink.Tests
{
    public class RecordDecodingTests
    {
        // 2012-05-05 09:07: day 5 and the month's low bits in byte 0, year 12 and the month's bit 3 in byte 1.
        private static readonly byte[] Measured = { 0xA5, 0x18, 0x07, 0x09 };

        /// <summary>
        /// Builds an eight-byte record from the shared date block, ORing typeBits into byte 2
        /// beside the minute and placing the four value bytes at 4 to 7.
        /// </summary>
        private static byte[] Record(byte typeBits, byte b4, byte b5, byte b6, byte b7)
        {
            return new byte[] { Measured[0], Measured[1], (byte)(Measured[2] | typeBits), Measured[3], b4, b5, b6, b7 };
        }

        [Fact]
        public void TemperatureDecodesDateTimeValuesAndType()
        {
            // Object temperature is little-endian 0x016F = 367 tenths, so 36.7. Ambient is 0x00FA
            // = 250 tenths, so 25.0. Type bits 0x40 select Forehead.
            Temperature temperature = new Temperature(Record(0x40, 0x6F, 0x01, 0xFA, 0x00));

            Assert.Equal(new DateTime(2012, 5, 5, 9, 7, 0), temperature.MeasureDateTime);
            Assert.Equal(36.7m, temperature.ObjectTemperature);
            Assert.Equal(25.0m, temperature.AmbientTemperature);
            Assert.Equal(TemperatureType.Forehead, temperature.ObjectType);
        }

        [Fact]
        public void BloodPressureDecodesDateTimeAndValues()
        {
            BloodPressure bloodPressure = new BloodPressure(Record(0, 120, 80, 72, 0));

            Assert.Equal(new DateTime(2012, 5, 5, 9, 7, 0), bloodPressure.MeasureDateTime);
            Assert.Equal(new[] { 120, 80, 72 }, new[] { bloodPressure.Systolic, bloodPressure.Diastolic, bloodPressure.Pulse });
        }

        [Fact]
        public void MonthOfZeroIsRejected()
        {
            byte[] bytes = Record(0, 120, 80, 72, 0);
            // Clearing the top three bits of byte 0 removes the month's low bits while keeping day
            // 5 (0xA5 & 0x1F = 0x05); since byte 1's month bit is already clear for May, the month
            // becomes 0.
            bytes[0] &= 0x1f;

            Assert.Throws<ArgumentOutOfRangeException>(() => new Temperature(bytes));
            Assert.Throws<ArgumentOutOfRangeException>(() => new BloodPressure(bytes));
        }

        // Type at 2; minute, hour, day, month, year - 2000 at 4 to 8; little-endian words from 10.
        private static Td8002QuickModeRecord QuickModeRecord(byte dataType, params int[] words)
        {
            // Eighteen bytes leave room for four words at 10 to 17, and the date bytes 30, 14, 24,
            // 12, 26 read as 14:30 on 24 December 2026.
            byte[] bytes = { 0x51, 0x25, dataType, 0, 30, 14, 24, 12, 26, 0, 0, 0, 0, 0, 0, 0, 0, 0 };
            for (int i = 0; i < words.Length; i++)
            {
                // Low byte first, so 312 is stored as 0x38 then 0x01.
                bytes[10 + 2 * i] = (byte)words[i];
                bytes[11 + 2 * i] = (byte)(words[i] >> 8);
            }
            return new Td8002QuickModeRecord(bytes);
        }

        [Fact]
        public void QuickModeRecordDecodesEachKind()
        {
            Td8002QuickModeRecord bpm = QuickModeRecord(0, 135, 85, 70, 102);
            Assert.Equal(new DateTime(2026, 12, 24, 14, 30, 0), bpm.MeasureDateTime);
            Assert.Equal(new[] { 135, 85, 70 }, new[] { bpm.BloodPressure.Systolic, bpm.BloodPressure.Diastolic, bpm.BloodPressure.Pulse });
            Assert.Contains("MeanArterialPressure:102", bpm.ToString());

            Td8002QuickModeRecord spo2 = QuickModeRecord(1, 97, 66);
            Assert.Contains("SpO2:97,Pulse:66", spo2.Spo2.ToString());
            Assert.Null(spo2.BloodPressure);

            Td8002QuickModeRecord bgm = QuickModeRecord(2, 312);
            Assert.Equal(312, bgm.BloodGlucose.Glucose);
            Assert.Equal(BloodGlucoseType.Gen, bgm.BloodGlucose.BGTypeData);

            // Kind 3 holds a temperature in tenths, so 365 gives 36.5, reported as an ear reading.
            Td8002QuickModeRecord irt = QuickModeRecord(3, 365);
            Assert.Equal(36.5m, irt.Temperature.ObjectTemperature);
            Assert.Equal(TemperatureType.Ear, irt.Temperature.ObjectType);
            Assert.Equal((byte)3, irt.QuickModeDataClass);
        }

        [Fact]
        public void QuickModeRecordOfUnknownKindHoldsNoReading()
        {
            Td8002QuickModeRecord record = QuickModeRecord(7, 120);

            Assert.Null(record.BloodPressure);
            Assert.Null(record.Spo2);
            Assert.Null(record.BloodGlucose);
            Assert.Null(record.Temperature);
        }

        [Fact]
        public void QuickModeRecordWithInvalidDateIsRejected()
        {
            byte[] bytes = new byte[18];
            // All-zero bytes give month and day 0, so building the date fails.
            Assert.Throws<ArgumentOutOfRangeException>(() => new Td8002QuickModeRecord(bytes));
        }
    }
}
