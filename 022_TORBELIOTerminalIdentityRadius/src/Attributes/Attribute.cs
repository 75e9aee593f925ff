using System;
using System.Net;
using System.Text;

namespace TORBELIO.Terminal.IdentityRadius.Attributes
{
    /// <summary>
    /// RADIUS attribute types (RFC 2865 section 5), by the names the attribute file uses.
    /// </summary>
    enum AttributeType : byte
    {
        UserName = 1, UserPassword = 2, ChapPassword = 3, NasIpAddress = 4, NasPort = 5, ServiceType = 6,
        FramedProtocol = 7, FramedIpAddress = 8, FramedIpNetmask = 9, FramedRouting = 10, FilterId = 11,
        FramedMtu = 12, FramedCompression = 13, LoginIpHost = 14, LoginService = 15, LoginTcpPort = 16,
        ReplyMessage = 18, CallbackNumber = 19, CallbackId = 20, FramedRoute = 22, FramedIpxNetwork = 23,
        State = 24, Class = 25, VendorSpecific = 26, SessionTimeout = 27, IdleTimeout = 28,
        TerminationAction = 29, CalledStationId = 30, CallingStationId = 31, NasIdentifier = 32,
        ProxyState = 33, LoginLatService = 34, LoginLatNode = 35, LoginLatGroup = 36,
        FramedAppleTalkLink = 37, FramedAppleTalkNetwork = 38, FramedAppleTalkZone = 39,
        ChapChallenge = 60, NasPortType = 61, PortLimit = 62, LoginLatPort = 63
    }

    /// <summary>
    /// Service-Type values (RFC 2865 section 5.6).
    /// </summary>
    enum ServiceType : uint
    {
        Login = 1, Framed = 2, CallbackLogin = 3, CallbackFramed = 4, Outbound = 5, Administrative = 6,
        NasPrompt = 7, AuthenticateOnly = 8, CallbackNasPrompt = 9, CallCheck = 10, CallbackAdministrative = 11
    }

    /// <summary>
    /// NAS-Port-Type values (RFC 2865 section 5.41).
    /// </summary>
    enum NasPortType : uint
    {
        Async = 0, Sync = 1, IsdnSync = 2, IsdnAsyncV120 = 3, IsdnAsyncV110 = 4, Virtual = 5, Piafs = 6,
        HdlcClearChannel = 7, X25 = 8, X75 = 9, G3Fax = 10, Sdsl = 11, AdslCap = 12, AdslDmt = 13, Idsl = 14,
        Ethernet = 15, Xdsl = 16, Cable = 17, WirelessOther = 18, Wireless80211 = 19
    }

    /// <summary>
    /// One attribute: type, length and value on the wire.
    /// </summary>
    abstract class Attribute
    {
        private byte[] _received;

        public AttributeType AttributeType { get; private set; }

        protected Attribute(AttributeType attributeType)
        {
            AttributeType = attributeType;
        }

        /// <summary>
        /// The value's bytes; null leaves the attribute out of the packet.
        /// </summary>
        protected abstract byte[] ValueToByteArray();

        internal byte[] ToByteArray()
        {
            // A received attribute (e.g. State) goes back byte for byte.
            byte[] value = _received ?? ValueToByteArray();
            if (value == null)
                return null;
            byte[] data = new byte[value.Length + 2];
            data[0] = (byte)AttributeType;
            data[1] = (byte)data.Length;
            Array.Copy(value, 0, data, 2, value.Length);
            return data;
        }

        internal static Attribute FromByteArray(AttributeType attributeType, byte[] value)
        {
            StringAttribute attribute = new StringAttribute(attributeType, Encoding.UTF8.GetString(value));
            attribute._received = value;
            return attribute;
        }
    }

    class StringAttribute : Attribute
    {
        public string Value { get; set; }

        public StringAttribute()
            : this(0, null)
        { }

        public StringAttribute(AttributeType attributeType, string value)
            : base(attributeType)
        {
            Value = value;
        }

        protected override byte[] ValueToByteArray()
        {
            return Value == null ? null : Encoding.UTF8.GetBytes(Value);
        }

        public override string ToString()
        {
            return Value;
        }
    }

    class IntegerAttribute : Attribute
    {
        protected uint BaseUintValue { get; set; }

        public IntegerAttribute(AttributeType attributeType, uint value)
            : base(attributeType)
        {
            BaseUintValue = value;
        }

        protected override byte[] ValueToByteArray()
        {
            return new byte[] { (byte)(BaseUintValue >> 24), (byte)(BaseUintValue >> 16), (byte)(BaseUintValue >> 8), (byte)BaseUintValue };
        }

        public override string ToString()
        {
            return BaseUintValue.ToString();
        }
    }

    class NasPortTypeAttribute : IntegerAttribute
    {
        public NasPortTypeAttribute(NasPortType value)
            : base(AttributeType.NasPortType, (uint)value)
        { }

        public override string ToString()
        {
            return ((NasPortType)BaseUintValue).ToString();
        }
    }

    class IpAddressAttribute : Attribute
    {
        public IPAddress Value { get; set; }

        public IpAddressAttribute(AttributeType attributeType, string value)
            : base(attributeType)
        {
            Value = IPAddress.Parse(value);
        }

        protected override byte[] ValueToByteArray()
        {
            return Value.GetAddressBytes();
        }

        public override string ToString()
        {
            return Value.ToString();
        }
    }
}
