using SensorConfigurationTool;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace Banner.Comm.Tests
{
    public class FaultyLineTests
    {
        /// <summary>
        /// Counts the requests that reach the sensor end, answering each with answer (if any),
        /// while the device call runs.
        /// </summary>
        private static int CountRequests(System.Func<BannerWirelessDevice, object> call, System.Func<List<byte>, byte[]> answer, out object result)
        {
            using var line = new SerialLine();
            using SerialPort port = line.OpenSensorEnd();
            var device = new BannerWirelessDevice(40, null) { CommPort = line.DeviceEnd, TimeOut = 200, Retries = 3 };
            int requests = 0;
            using var stop = new CancellationTokenSource();
            Task peer = Task.Factory.StartNew(() =>
            {
                var buffer = new byte[256];
                port.ReadTimeout = 50;
                while (!stop.IsCancellationRequested)
                {
                    try
                    {
                        var request = buffer.Take(port.Read(buffer, 0, buffer.Length)).ToList();
                        Thread.Sleep(5);
                        requests++;
                        byte[] reply = answer(request);
                        if (reply != null)
                            port.Write(reply, 0, reply.Length);
                    }
                    catch (System.TimeoutException) { }
                }
            }, TaskCreationOptions.LongRunning);
            result = call(device);
            stop.Cancel();
            peer.Wait();
            return requests;
        }

        [Fact]
        public void AnUnansweredReadFailsAfterRetriesTries()
        {
            int requests = CountRequests(d => d.Modbus_ReadRegisters(1, 1, 2), r => null, out object result);

            Assert.Equal(3, requests);
            Assert.Empty((List<ushort>)result);
        }

        [Fact]
        public void AReplyWithABadCrcFailsAfterRetriesTries()
        {
            byte[] badCrc = { 1, 3, 4, 0, 1, 0, 2, 0x00, 0x00 };

            int requests = CountRequests(d => d.Modbus_ReadRegisters(1, 1, 2), r => badCrc, out object result);

            Assert.Equal(3, requests);
            Assert.Empty((List<ushort>)result);
        }

        [Fact]
        public void ASeldenorBusReplyWithABadChecksumIsRepeatedThenFails()
        {
            int requests = CountRequests(d => d.SeldenorBus_GetSlaveID(), r => new byte[] { 4, 0xA5, 0, 5, 0 }, out object result);

            Assert.Equal(3, requests);
            Assert.Equal(-1, (int)result);
        }

        private static byte[] Frame(byte command, byte code, byte high, byte low)
        {
            return new byte[] { command, code, high, low, (byte)(0x5A ^ command ^ code ^ high ^ low) };
        }

        private static Comms.ConnectionAction Process(byte[] tx, byte[] rx)
        {
            var bus = new SeldenorBus { TXMessageBin = tx.ToList() };
            bus.TXMessageBin.ToArray();
            bus.RXMessageBin = rx.ToList();
            return bus.ProcessRX();
        }

        [Fact]
        public void SeldenorBusProcessRXJudgesReplies()
        {
            byte[] write = { 3, 0xA5, 0, 7 };
            Assert.Equal(Comms.ConnectionAction.Proceed, Process(write, Frame(3, 0xA5, 0, 7)));
            Assert.Equal(Comms.ConnectionAction.Repeat, Process(write, Frame(3, 0xA5, 0, 8)));
            Assert.Equal(Comms.ConnectionAction.Repeat, Process(write, Frame(4, 0xA5, 0, 7)));
            Assert.Equal(Comms.ConnectionAction.Repeat, Process(write, new byte[] { 3, 0xA5, 0, 7, 0 }));
            Assert.Equal(Comms.ConnectionAction.Repeat, Process(write, new byte[0]));

            byte[] reset = { 3, 0xFF, 0, 0 };
            Assert.Equal(Comms.ConnectionAction.Proceed, Process(reset, Frame(3, 0xFF, 1, 1)));
            Assert.Equal(Comms.ConnectionAction.Proceed, Process(reset, Frame(3, 0xFF, 2, 1)));
            Assert.Equal(Comms.ConnectionAction.Repeat, Process(reset, Frame(3, 0xFF, 1, 0)));

            Assert.Equal(Comms.ConnectionAction.Proceed, Process(new byte[] { 4, 0xA0, 0, 0 }, Frame(4, 0xA0, 0, 2)));
            Assert.Equal(Comms.ConnectionAction.Stop, Process(new byte[] { 0x0E, 0x14, 0, 0 }, Frame(0x0E, 0x14, 0, 0)));
        }
    }
}
