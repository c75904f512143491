/*
 * Delegate type whose handlers receive a single AbstractConnection argument.
 */
namespace TeldaLor.PcLink.Connection
{
    public delegate void MeterIsConnectedCallback(AbstractConnection connection);
}
