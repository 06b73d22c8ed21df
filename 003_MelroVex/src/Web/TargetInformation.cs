/*
 * Parses and writes a block of four typed, length-prefixed UTF-16LE strings that name a domain, a
 * server and their DNS forms. The byte-array constructor walks the block entry by entry and passes
 * each one to Read, which stores the string according to its type code. Write emits the four
 * entries in a fixed order, optionally preceded by a header that points at them. Length gives the
 * size announced in that header.
 */
using System;
using System.Text;
using System.Globalization;

namespace MelroVex.Web {
    public class TargetInformation {
        public string Domain;
        public string Server;
        public string DNSDomain;
        public string DNSServer;

        public TargetInformation(string domain, string server, string dnsDomain, string dnsServer) {
            Domain = domain;
            Server = server;
            DNSDomain = dnsDomain;
            DNSServer = dnsServer;
        }

        /// <summary>
        /// Reads exactly four entries, with no bounds or count check. Each entry is a 2-byte type,
        /// a 2-byte byte length and that many bytes of text. For example, a domain "AB" is stored
        /// as 02 00 04 00 followed by four bytes, so the next entry starts eight bytes later.
        /// </summary>
        public TargetInformation(byte[] data, int valueOffset) {
            int type = BitConverterLE.ToUInt16(data, valueOffset);
            int length = BitConverterLE.ToUInt16(data, valueOffset + 2);
            Read(data, type, valueOffset + 4, length);
            valueOffset += 4 + length;

            type = BitConverterLE.ToUInt16(data, valueOffset);
            length = BitConverterLE.ToUInt16(data, valueOffset + 2);
            Read(data, type, valueOffset + 4, length);
            valueOffset += 4 + length;

            type = BitConverterLE.ToUInt16(data, valueOffset);
            length = BitConverterLE.ToUInt16(data, valueOffset + 2);
            Read(data, type, valueOffset + 4, length);
            valueOffset += 4 + length;

            type = BitConverterLE.ToUInt16(data, valueOffset);
            length = BitConverterLE.ToUInt16(data, valueOffset + 2);
            Read(data, type, valueOffset + 4, length);
        }

        /// <summary>
        /// Unknown type codes are ignored, so a field whose code never appears stays null.
        /// </summary>
        void Read(byte[] data, int type, int offset, int length) {
            switch (type) {
                case 2:
                    Domain = Encoding.Unicode.GetString(data, offset, length);
                    break;

                case 1:
                    Server = Encoding.Unicode.GetString(data, offset, length);
                    break;

                case 4:
                    DNSDomain = Encoding.Unicode.GetString(data, offset, length);
                    break;

                case 3:
                    DNSServer = Encoding.Unicode.GetString(data, offset, length);
                    break;
            }
        }

        /// <summary>
        /// Twenty fixed bytes plus two bytes per character of each string. This throws if any field
        /// is null.
        /// </summary>
        public int Length {
            get { return 5 * 4 + Domain.Length * 2 + Server.Length * 2 + DNSServer.Length * 2 + DNSDomain.Length * 2; }
        }

        /// <summary>
        /// When offset is positive, six header bytes are written there first: Length as a
        /// little-endian 16-bit value, the same two bytes again, then valueOffset as a 16-bit
        /// value. An offset of 0 skips the header.
        /// </summary>
        public void Write(byte[] data, int valueOffset, int offset = 0) {
            if (offset > 0) {
                int len = Length;
                data[offset++] = (byte)(len & 0xff);
                data[offset++] = (byte)( (len >> 8) & 0xff);
                data[offset + 0] = data[offset - 2];
                data[offset + 1] = data[offset - 1];
                offset += 2;
                data[offset++] = (byte)(valueOffset & 0xff);
                data[offset++] = (byte)((valueOffset >> 8) & 0xff);
            }

            int position = valueOffset;
            data[position++] = 0x02;
            data[position++] = 0x00;

            // The domain and server names are uppercased with the invariant culture, while the DNS
            // names are written as given.
            byte[] buf = Encoding.Unicode.GetBytes(Domain.ToUpper(CultureInfo.InvariantCulture));
            // Each length is written low byte first, so a 6-byte name gives 06 00.
            data[position++] = (byte)buf.Length;
            data[position++] = (byte)((buf.Length >> 8) & 0xff);
            Buffer.BlockCopy(buf, 0, data, position, buf.Length);
            position += buf.Length;

            data[position++] = 0x01;
            data[position++] = 0x00;

            buf = Encoding.Unicode.GetBytes(Server.ToUpper(CultureInfo.InvariantCulture));
            data[position++] = (byte)buf.Length;
            data[position++] = (byte)((buf.Length >> 8) & 0xff);
            Buffer.BlockCopy(buf, 0, data, position, buf.Length);
            position += buf.Length;

            data[position++] = 0x04;
            data[position++] = 0x00;

            buf = Encoding.Unicode.GetBytes(DNSDomain);
            data[position++] = (byte)buf.Length;
            data[position++] = (byte)((buf.Length >> 8) & 0xff);
            Buffer.BlockCopy(buf, 0, data, position, buf.Length);
            position += buf.Length;

            data[position++] = 0x03;
            data[position++] = 0x00;

            buf = Encoding.Unicode.GetBytes(DNSServer);
            data[position++] = (byte)buf.Length;
            data[position++] = (byte)((buf.Length >> 8) & 0xff);
            Buffer.BlockCopy(buf, 0, data, position, buf.Length);
            position += buf.Length;
        }

        public override string ToString() {
            return "[(" + Domain + ") (" + Server + ") (" + DNSDomain + ") (" + DNSServer + ")]";
        }
    }
}
