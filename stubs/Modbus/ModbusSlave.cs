// Stand-in for the Modbus library NModbus4 (namespace Modbus.Device): a Modbus TCP slave that answers
// read holding registers (function 3) from its DataStore, to several clients at once.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Modbus.Data;

namespace Modbus.Device
{
    public abstract class ModbusSlave : IDisposable
    {
        public DataStore DataStore { get; set; }

        public event EventHandler<ModbusSlaveRequestEventArgs> ModbusSlaveRequestReceived;

        public abstract void Listen();

        public abstract void Dispose();

        protected void OnRequestReceived() => ModbusSlaveRequestReceived?.Invoke(this, new ModbusSlaveRequestEventArgs());
    }

    public class ModbusSlaveRequestEventArgs : EventArgs { }

    public class ModbusTcpSlave : ModbusSlave
    {
        private readonly TcpListener _listener;
        private readonly List<TcpClient> _clients = new List<TcpClient>();
        private volatile bool _disposed;

        private ModbusTcpSlave(TcpListener listener) => _listener = listener;

        // A slave reached at its own TCP address answers any unit id and echoes it in the reply.
        public static ModbusTcpSlave CreateTcp(byte unitId, TcpListener listener) => new ModbusTcpSlave(listener);

        // Accepts on a background thread and returns at once; each client is served on a thread of its own.
        public override void Listen()
        {
            _listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (!_disposed)
                    {
                        var client = _listener.AcceptTcpClient();
                        lock (_clients) _clients.Add(client);
                        new Thread(() => Serve(client)) { IsBackground = true }.Start();
                    }
                }
                catch (Exception) { } // the listener was stopped
            }) { IsBackground = true }.Start();
        }

        private void Serve(TcpClient client)
        {
            try
            {
                var stream = client.GetStream();
                var header = new byte[7]; // MBAP: transaction id, protocol id, length, unit id
                while (!_disposed && ReadAll(stream, header))
                {
                    int length = header[4] << 8 | header[5];
                    if (length < 2) break;
                    var pdu = new byte[length - 1];
                    if (!ReadAll(stream, pdu)) break;
                    OnRequestReceived();
                    var reply = Answer(pdu);
                    var frame = new byte[7 + reply.Length];
                    Array.Copy(header, frame, 7);
                    frame[4] = (byte)((reply.Length + 1) >> 8);
                    frame[5] = (byte)(reply.Length + 1);
                    reply.CopyTo(frame, 7);
                    stream.Write(frame, 0, frame.Length);
                }
            }
            catch (Exception) { } // the client left or the slave was disposed
            finally
            {
                lock (_clients) _clients.Remove(client);
                client.Close();
            }
        }

        private byte[] Answer(byte[] pdu)
        {
            if (pdu[0] != 3) return Error(pdu[0], 1);
            if (pdu.Length < 5) return Error(pdu[0], 3);
            int start = pdu[1] << 8 | pdu[2], count = pdu[3] << 8 | pdu[4];
            if (count < 1 || count > 125) return Error(pdu[0], 3);
            var values = DataStore.ReadHoldingRegisters(start, count);
            if (values == null) return Error(pdu[0], 2);
            var reply = new byte[2 + 2 * count];
            reply[0] = 3;
            reply[1] = (byte)(2 * count);
            for (int i = 0; i < count; i++)
            {
                reply[2 + 2 * i] = (byte)(values[i] >> 8);
                reply[3 + 2 * i] = (byte)values[i];
            }
            return reply;
        }

        private static byte[] Error(byte function, byte code) => new[] { (byte)(function | 0x80), code };

        private static bool ReadAll(Stream stream, byte[] buffer)
        {
            for (int n = 0, got; n < buffer.Length; n += got)
                if ((got = stream.Read(buffer, n, buffer.Length - n)) == 0) return false;
            return true;
        }

        // Stops accepting and closes every open connection.
        public override void Dispose()
        {
            _disposed = true;
            _listener.Stop();
            lock (_clients) foreach (var client in _clients) client.Close();
        }
    }
}
