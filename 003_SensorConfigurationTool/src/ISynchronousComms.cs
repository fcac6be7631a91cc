/*
 * Describes one synchronous exchange: read-only outgoing text plus bytes, whether a reply is
 * expected, the reply, separate send and receive statuses, and ProcessRX returning a connection
 * action.
 */
using System.Collections.Generic;

namespace SensorConfigurationTool
{
    public interface ISynchronousComms
    {
        string TXMessage { get; }
        List<byte> TXMessageBin { get; set; }
        bool ExpectsResponse { get; set; }
        string RXMessage { get; set; }
        List<byte> RXMessageBin { get; set; }
        Comms.Errors TXStatus { get; set; }
        Comms.Errors RXStatus { get; set; }
        Comms.PacketFormat MessageFormat { get; set; }
        Comms.ConnectionAction ProcessRX();
    }
}
