namespace SensorConfigurationTool
{
    /// <summary>
    /// The states and outcomes of one request/response exchange on the serial line.
    /// </summary>
    public class Comms
    {
        /// <summary>
        /// Result of sending a request or waiting for its response.
        /// </summary>
        public enum Errors
        {
            None,
            Timeout
        }

        public enum PacketFormat
        {
            Binary
        }

        /// <summary>
        /// What to do after a response: go on with it, send the request again or give up.
        /// </summary>
        public enum ConnectionAction
        {
            None,
            Proceed,
            Repeat,
            Stop
        }

        /// <summary>
        /// Whether the sensor is on the serial line itself or reached through a DXM bridge.
        /// </summary>
        public enum ConnectionType
        {
            Direct,
            FromDXM
        }
    }
}
