// Stand-in for the Modbus library NModbus4 (namespace Modbus.Data): the registers a slave answers from.
using System;
using System.Collections.ObjectModel;

namespace Modbus.Data
{
    public class DataStore
    {
        // Protocol address a is HoldingRegisters[a + 1]; index 0 is never served.
        public Collection<ushort> HoldingRegisters { get; } = new Collection<ushort>();

        public event EventHandler<DataStoreEventArgs> DataStoreReadFrom;

        // Null when the range runs past the last register.
        internal ushort[] ReadHoldingRegisters(int start, int count)
        {
            if (start + count >= HoldingRegisters.Count) return null;
            var values = new ushort[count];
            for (int i = 0; i < count; i++) values[i] = HoldingRegisters[start + 1 + i];
            DataStoreReadFrom?.Invoke(this, new DataStoreEventArgs());
            return values;
        }
    }

    public class DataStoreEventArgs : EventArgs { }
}
