/*
 * Exception, with or without a message, for when no usable connection parameters can be detected.
 */
using System;

namespace TeldaLor.PcLink.Exceptions
{
    /// <summary>
    /// 偵測不到可用的連線參數
    /// </summary>
    public class ConnectionParamNotFoundException : Exception
    {
        public ConnectionParamNotFoundException()
        {

        }

        public ConnectionParamNotFoundException(string message)
            : base(message)
        {

        }
    }
}
