using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using TORBELIO.Terminal.IdentityRadius.Attributes;
using Attribute = TORBELIO.Terminal.IdentityRadius.Attributes.Attribute;

namespace TORBELIO.Terminal.IdentityRadius
{
    /// <summary>
    /// RADIUS packet codes (RFC 2865 section 3).
    /// </summary>
    enum PacketType : byte
    {
        AccessRequest = 1,
        AccessAccept = 2,
        AccessReject = 3,
        AccessChallenge = 11
    }

    /// <summary>
    /// One RADIUS packet: code, identifier, authenticator and attributes.
    /// </summary>
    class Packet
    {
        public PacketType PacketType { get; private set; }
        public byte Identifier { get; private set; }
        public byte[] Authenticator { get; private set; }
        public List<Attribute> Attributes { get; private set; }

        public Packet(PacketType packetType, byte identifier, byte[] authenticator)
        {
            PacketType = packetType;
            Identifier = identifier;
            Authenticator = authenticator;
            Attributes = new List<Attribute>();
        }

        public Attribute GetAttribute(AttributeType attributeType)
        {
            return Attributes.Find(a => a.AttributeType == attributeType);
        }

        internal byte[] ToByteArray()
        {
            List<byte> data = new List<byte>();
            data.Add((byte)PacketType);
            data.Add(Identifier);
            data.Add(0);
            data.Add(0);
            data.AddRange(Authenticator);
            foreach (Attribute attribute in Attributes)
            {
                byte[] bytes = attribute.ToByteArray();
                if (bytes != null)
                    data.AddRange(bytes);
            }
            data[2] = (byte)(data.Count >> 8);
            data[3] = (byte)data.Count;
            return data.ToArray();
        }

        /// <summary>
        /// Reads an answer to the request; null when it is malformed, answers another identifier or
        /// its response authenticator (MD5 of the packet with the request authenticator, plus the
        /// secret) does not match.
        /// </summary>
        internal static Packet Parse(byte[] data, Packet request, byte[] secret)
        {
            if (data.Length < 20 || data[1] != request.Identifier)
                return null;
            int length = (data[2] << 8) | data[3];
            if (length < 20 || length > data.Length)
                return null;

            byte[] check = new byte[length + secret.Length];
            Array.Copy(data, check, length);
            Array.Copy(request.Authenticator, 0, check, 4, 16);
            Array.Copy(secret, 0, check, length, secret.Length);
            byte[] hash = MD5.Create().ComputeHash(check);
            for (int i = 0; i < 16; i++)
            {
                if (hash[i] != data[4 + i])
                    return null;
            }

            byte[] authenticator = new byte[16];
            Array.Copy(data, 4, authenticator, 0, 16);
            Packet packet = new Packet((PacketType)data[0], data[1], authenticator);
            for (int offset = 20; offset + 2 <= length; )
            {
                int attributeLength = data[offset + 1];
                if (attributeLength < 2 || offset + attributeLength > length)
                    return null;
                byte[] value = new byte[attributeLength - 2];
                Array.Copy(data, offset + 2, value, 0, value.Length);
                packet.Attributes.Add(Attribute.FromByteArray((AttributeType)data[offset], value));
                offset += attributeLength;
            }
            return packet;
        }
    }

    /// <summary>
    /// An Access-Request with user name, hidden password, NAS address and service type.
    /// </summary>
    class AccessRequest
    {
        public Packet Packet { get; private set; }

        public AccessRequest(string nasIpAddress, ServiceType serviceType, string userName, string password, Client client)
        {
            byte[] authenticator = new byte[16];
            RandomNumberGenerator.Create().GetBytes(authenticator);
            Packet = new Packet(PacketType.AccessRequest, client.NextIdentifier(), authenticator);
            Packet.Attributes.Add(new TextAttribute(AttributeType.UserName, userName));
            Packet.Attributes.Add(new PasswordAttribute(client.Secret, authenticator, password));
            Packet.Attributes.Add(new IpAddressAttribute(AttributeType.NasIpAddress, nasIpAddress));
            Packet.Attributes.Add(new IntegerAttribute(AttributeType.ServiceType, (uint)serviceType));
        }
    }

    /// <summary>
    /// The server's answer to a request.
    /// </summary>
    class Response
    {
        public Packet Packet { get; private set; }

        public Response(Packet packet)
        {
            Packet = packet;
        }
    }

    /// <summary>
    /// Sends requests over UDP to one RADIUS server and waits for the matching answer.
    /// </summary>
    class Client
    {
        private readonly IPEndPoint _server;
        private byte _identifier = (byte)new Random().Next(256);

        internal string Secret { get; private set; }
        public int SendTimeout { get; set; }
        public int ReceiveTimeout { get; set; }
        public short Ttl { get; set; }

        public Client(IPAddress address, ushort port, string secret)
        {
            _server = new IPEndPoint(address, port);
            Secret = secret;
            SendTimeout = 5000;
            ReceiveTimeout = 5000;
            Ttl = 50;
        }

        internal byte NextIdentifier()
        {
            return _identifier++;
        }

        /// <summary>
        /// Sends the request; with waitForResponse, returns the server's answer, or null when none
        /// came within ReceiveTimeout.
        /// </summary>
        public Response Send(AccessRequest request, bool waitForResponse)
        {
            byte[] secret = System.Text.Encoding.UTF8.GetBytes(Secret);
            using (UdpClient udp = new UdpClient(_server.AddressFamily))
            {
                udp.Client.SendTimeout = SendTimeout;
                udp.Client.ReceiveTimeout = ReceiveTimeout;
                udp.Ttl = Ttl;
                byte[] data = request.Packet.ToByteArray();
                udp.Send(data, data.Length, _server);
                if (!waitForResponse)
                    return null;

                DateTime deadline = DateTime.UtcNow.AddMilliseconds(ReceiveTimeout);
                while (DateTime.UtcNow < deadline)
                {
                    IPEndPoint from = null;
                    byte[] answer;
                    try
                    {
                        answer = udp.Receive(ref from);
                    }
                    catch (SocketException)
                    {
                        return null;
                    }
                    Packet packet = Packet.Parse(answer, request.Packet, secret);
                    if (packet != null)
                        return new Response(packet);
                }
                return null;
            }
        }
    }
}
