using TeldaLor.PcLink.Connection;

namespace TeldaLor.PcLink.Meter
{
    /// <summary>
    /// 依量測設備回報的機型，產生對應的量測物件
    /// </summary>
    public static class MeterManager
    {
        /// <summary>
        /// Asks the meter on the connected connection its model number and creates its meter class:
        /// thermometers read as GenIrtMeter, models without a class of their own as GenBpmMeter.
        /// Throws MeterCommandException when no meter answers.
        /// </summary>
        public static AbstractMeter GetConnectedMeter(AbstractConnection connection)
        {
            switch (new GenBpmMeter(connection).GetMeterType())
            {
                case MeterType.Td4243:
                case MeterType.Td4223:
                    return new Td4243(connection);

                case MeterType.Td4222:
                case MeterType.Td4225:
                case MeterType.Td4207:
                    return new Td4222(connection);

                case MeterType.Td4255:
                    return new GenBgmMeter(connection);

                case MeterType.Td1119:
                case MeterType.Td3132:
                case MeterType.Td4116:
                case MeterType.Td4227:
                case MeterType.Td4230:
                case MeterType.Td4232:
                case MeterType.Td4237:
                case MeterType.Td4242:
                case MeterType.Td4248:
                case MeterType.Td4256:
                case MeterType.Td4265:
                case MeterType.Td4267:
                    return new GenIrtMeter(connection);

                default:
                    return new GenBpmMeter(connection);
            }
        }
    }
}
