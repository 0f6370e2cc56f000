/*
 * Defines the event kinds and the record that Listener's OnUrb handler fills from the header of a
 * raw URB buffer.
 */
namespace CsharpSampleUsb
{
    public enum UsbEventType
    {
        EVENT_URB = 0,
        EVENT_DEVICECONNECTED = 1,
        EVENT_DEVICEDISCONNECTED = 2,
        EVENT_DEVICESURPRISEREMOVAL = 3,
        EVENT_DEVICEQUERYID = 4,
        EVENT_DEVICEQUERYTEXT = 5,
        EVENT_PIPEINFO = 6,
        EVENT_QUERYINTERFACE = 7
    }

    /// <summary>
    /// The fields are filled in declaration order from a packed buffer, and Size and Source are
    /// split from one 32-bit word.
    /// </summary>
    public class USBPACKET
    {
        //
        // Describes a single USB packet.
        // 
        public ulong Ordinal;
        public ulong EntryTime;
        public ulong Size;
        public ulong Source;
        public UsbEventType EventType;
        public ushort Flags;
        public byte EndpointAddress;
        public ulong LastTimeMark;
    }
}
