using System;
using System.Globalization;
using System.Text;


namespace MelroVex.Web
{
    /// <summary>
    /// A class to manage what is known as "Security Buffers" in openly available documentation.
    /// These, believe it or not, are little packages of information that are used to authenticate
    /// users and programs accessing network resources.
    /// By wrapping them into a class, maintenance and ease of use is much improved.
    /// </summary>
    public class SecurityBuffer
    {
        private int length;
        private int ValueOffset;
        private string value;
        private bool unicode;
        public bool UpperCase;

        /// <summary>
        /// Gets the length of the current value.
        /// </summary>
        public int Length
        {
            get { return length; }
        }

        /// <summary>
        /// Gets or sets the current value of the buffer.
        /// </summary>
        public string Value
        {
            get
            {
                if (UpperCase)
                    return value.ToUpper(CultureInfo.InvariantCulture);
                else
                    return this.value;
            }
            set
            {
                this.value = value;
                length = this.value.Length * (Unicode ? 2 : 1);
            }
        }

        /// <summary>
        /// Gets the bytes in the encoding requested.
        /// </summary>
        public byte[] Bytes
        {
            get
            {
                string value = UpperCase ? this.value.ToUpper(CultureInfo.InvariantCulture) : this.value;

                if (!Unicode)
                    return Encoding.ASCII.GetBytes(value);
                else
                    return Encoding.Unicode.GetBytes(value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating if the current encoding will use unicode or ascii bytes.
        /// </summary>
        public bool Unicode
        {
            get { return unicode; }
            set
            {
                unicode = value;
                length = this.value.Length * (value ? 2 : 1);
            }
        }

        /// <summary>
        /// Creates a security buffer from a string, optionally forcing it to uppercase.
        /// </summary>
        /// <param name="value">The string value.</param>
        ///	<param name="upperCase">if set to <c>true</c> [upper case].</param>
        /// <param name="unicode">if set to <c>true</c> [unicode].</param>
        public SecurityBuffer(string value, bool upperCase = false, bool unicode = false)
        {
            this.length = value.Length * (unicode ? 2 : 1);
            this.unicode = unicode;
            UpperCase = upperCase;
            this.value = value;
            ValueOffset = 0;
        }

        /// <summary>
        /// Creates a new SecurityBuffer from a byte array retrieving the value of the buffer
        /// from the data starting at the valueOffset specified.
        /// </summary>
        public SecurityBuffer(byte[] data, int offset, bool upperCase = false, bool unicode = false)
        {
            length = BitConverterLE.ToUInt16(data, offset);

            ValueOffset = BitConverterLE.ToUInt16(data, offset + 4);

            this.unicode = unicode;
            UpperCase = upperCase;

            this.value = unicode ?
                Encoding.Unicode.GetString(data, ValueOffset, length) :
                Encoding.ASCII.GetString(data, ValueOffset, length);
        }

        /// <summary>
        /// Performs an implicit conversion from <see cref="System.String"/> to <see cref="MelroVex.Web.SecurityBuffer"/>.
        /// </summary>
        /// <param name="value">The string value.</param>
        /// <returns>The Security Buffer result of the conversion.</returns>
        public static implicit operator SecurityBuffer(string value)
        {
            return new SecurityBuffer(value, false, false);
        }

        /// <summary>
        /// Performs an implicit conversion from <see cref="MelroVex.Web.SecurityBuffer"/> to an array of <see cref="System.Byte"/>
        /// </summary>
        /// <param name="sb">The SecurityBuffer.</param>
        /// <returns>A byte array representing the Security Buffer</returns>
        public static implicit operator byte[](SecurityBuffer sb)
        {
            return sb.Bytes;
        }

        /// <summary>
        /// Returns true is this has data and that data is located after the specified index,
        /// or if this has no data.
        /// </summary>
        public bool HasData(int aboveIndex)
        {
            return (this.ValueOffset == 0) || (this.ValueOffset >= aboveIndex);
        }

        /// <summary>
        /// Writes the SecurityBuffer to the supplied byte array.
        /// Since this can have a value, the valueOffset specifies where to write the value,
        /// and the infobuffer (8 bytes) is written at "offset"
        /// </summary>
        public void Write(byte[] data, int offset, int valueOffset)
        {
            // re-calc these, in case the user changed them
            // after creating the Security Buffer
            this.length = (this.value.Length * (Unicode ? 2 : 1));
            this.ValueOffset = this.length > 0 ? valueOffset : 0;

            // write the infobuffer
            data[offset++] = (byte)this.length;
            data[offset++] = (byte)(this.length >> 8);
            data[offset] = data[offset - 2];
            data[offset + 1] = data[offset - 1];
            offset += 2;
            data[offset++] = (byte)this.ValueOffset;
            data[offset] = (byte)(this.ValueOffset >> 8);

            // and copy the value if there is one
            if (Length > 0)
            {
                string value = UpperCase ? this.value.ToUpper(CultureInfo.InvariantCulture) : this.value;
                byte[] buffer = Unicode ? Encoding.Unicode.GetBytes(value) : Encoding.ASCII.GetBytes(value);
                Buffer.BlockCopy(buffer, 0, data, valueOffset, buffer.Length);
            }
        }

        public override string ToString()
        {
            return "[" + (UpperCase ? value.ToUpper(CultureInfo.InvariantCulture) : value) + (unicode ? " U" : "") + "]";
        }
    }

    /// <summary>
    /// Represents the a common security buffer containing some sort of key
    /// such as a challenge or some other randomly generated value
    /// </summary>
    public class SecurityBufferKey
    {
        protected byte[] key;
        protected int ValueOffset;

        /// <summary>
        /// This gets or sets the key for the buffer
        /// </summary>
        public byte[] Key
        {
            get
            {
                return key;
            }
            set
            {
                if (key != null)
                    Array.Clear(key, 0, key.Length);
                key = value != null ? (byte[])value.Clone() : null;
            }
        }

        /// <summary>
        /// Returns the length of the internal key field
        /// </summary>
        public virtual int Length
        {
            get
            {
                return key != null ? key.Length : 0;
            }
        }

        public SecurityBufferKey()
            :this(null)
        {
        }

        /// <summary>
        /// Creates a new instance from the byte array specified
        /// </summary>
        /// <param name="key"></param>
        public SecurityBufferKey(byte[] key)
        {
            this.key = key != null ? (byte[])key.Clone() : null;
            ValueOffset = 0;
        }

        /// <summary>
        /// Initializes a new instance with the byte array data starting at the specified offset
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="offset">The offset.</param>
        public SecurityBufferKey(byte[] data, int offset, int length = 0)
        {
            if (length == 0)
            {
                length = BitConverterLE.ToUInt16(data, offset);
                offset = BitConverterLE.ToUInt16(data, offset + 4);
            }
            ValueOffset = offset;
            key = new byte[length];
            Buffer.BlockCopy(data, offset, key, 0, length);
        }

        /// <summary>
        /// Performs an implicit conversion from array of <see cref="System.Byte"/> to <see cref="MelroVex.Web.SecurityBufferKey"/>.
        /// </summary>
        /// <param name="key">An array of bytes</param>
        /// <returns>The result of the conversion.</returns>
        public static implicit operator SecurityBufferKey(byte[] key)
        {
            return new SecurityBufferKey(key);
        }

        /// <summary>
        /// Performs an implicit conversion from <see cref="MelroVex.Web.SecurityBufferKey"/> to array of <see cref="System.Byte"/>.
        /// </summary>
        /// <param name="sb">The SecurityBufferKey.</param>
        /// <returns>The result of the conversion.</returns>
        public static implicit operator byte[](SecurityBufferKey sb)
        {
            return sb.key;
        }

        ~SecurityBufferKey()
        {
            if (key != null)
                Array.Clear(key, 0, key.Length);
        }

        /// <summary>
        /// Returns true if the Security Buffer has data at or above the specified index.
        /// </summary>
        /// <param name="aboveIndex">The above index.</param>
        /// <returns>True if the data in the buffer is above the index specified</returns>
        public virtual bool HasData(int aboveIndex)
        {
            return (this.ValueOffset == 0) || (this.ValueOffset >= aboveIndex);
        }

        /// <summary>
        /// Writes the SecurityBufferKey to the supplied byte array.
        /// If an offset is specified, "valueOffset" specifies where the key is written
        /// and the 8 bytes of data associated with the header of Security Buffers are written at "offset",
        /// otherwise, the key is simply written at the position specified by valueOffset.
        /// </summary>
        public virtual void Write(byte[] data, int valueOffset, int offset = 0)
        {
            if (offset > 0)
            {
                this.ValueOffset = (Length > 0) ? valueOffset : 0;
                valueOffset = this.ValueOffset;

                // write the infobuffer
                data[offset++] = (byte)this.Length;
                data[offset++] = (byte)(this.Length >> 8);
                data[offset] = data[offset - 2];
                data[offset + 1] = data[offset - 1];
                offset += 2;
                data[offset++] = (byte)this.ValueOffset;
                data[offset] = (byte)(this.ValueOffset >> 8);
            }

            // and copy the value if there is one
            if (key != null)
            {
                this.ValueOffset = valueOffset;
                Buffer.BlockCopy(key, 0, data, valueOffset, key.Length);
            }
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("[");
            if (this.Key != null)
            {
                foreach (byte b in key)
                {
                    if (b < 0x10)
                        sb.Append("0").Append(b.ToString("X")).Append(",");
                    else
                        sb.Append(b.ToString("X")).Append(",");
                }
                if (sb.Length > 1)
                    sb.Length--;
            }
            sb.Append("]");
            return sb.ToString();
        }


    }

    /// <summary>
    /// Represents the extended version of a common security buffer containing some sort of key
    /// such as a challenge or some other randomly generated value.
    /// </summary>
    public class SecurityBufferKeyExt : SecurityBufferKey
    {
        /// <summary>
        /// The target information associated with the buffer.
        /// </summary>
        public TargetInformation TargetInfo
        {
            get;
            set;
        }

        /// <summary>
        /// Returns the length of the internal key field
        /// </summary>
        public override int Length
        {
            get
            {
                return key != null ? key.Length : 0;
            }
        }


        /// <summary>
        /// The internal date time stamp to help authenticate the client.
        /// </summary>
        public DateTime TimeStamp
        {
            get;
            set;
        }

        public SecurityBufferKeyExt()
            : this(null)
        {
        }

        /// <summary>
        /// Creates a new instance from the byte array specified
        /// </summary>
        /// <param name="key"></param>
        public SecurityBufferKeyExt(byte[] key)
        {
            this.key = key != null ? (byte[])key.Clone() : null;
            ValueOffset = 0;
        }

        /// <summary>
        /// Initializes a new instance with the byte array data starting at the specified offset
        /// </summary>
        /// <param name="data">The data.</param>
        /// <param name="offset">The offset.</param>
        public SecurityBufferKeyExt(byte[] data, int offset, int length = 0)
        {
            if (length == 0)
            {
                length = BitConverterLE.ToUInt16(data, offset);
                offset = BitConverterLE.ToUInt16(data, offset + 4);
            }
            ValueOffset = offset;
            key = new byte[length];
            Buffer.BlockCopy(data, offset, key, 0, length);
        }

        /// <summary>
        /// Performs an implicit conversion from array of <see cref="System.Byte"/> to <see cref="MelroVex.Web.SecurityBufferKeyExt"/>.
        /// </summary>
        /// <param name="key">An array of bytes</param>
        /// <returns>The result of the conversion.</returns>
        public static implicit operator SecurityBufferKeyExt(byte[] key)
        {
            return new SecurityBufferKeyExt(key);
        }

        /// <summary>
        /// Performs an implicit conversion from <see cref="MelroVex.Web.SecurityBufferKeyExt"/> to array of <see cref="System.Byte"/>.
        /// </summary>
        /// <param name="sb">The SecurityBufferKeyExt.</param>
        /// <returns>The result of the conversion.</returns>
        public static implicit operator byte[](SecurityBufferKeyExt sb)
        {
            return sb.key;
        }

        ~SecurityBufferKeyExt()
        {
            if (key != null)
                Array.Clear(key, 0, key.Length);
        }

        /// <summary>
        /// Returns true if the Security Buffer has data at or above the specified index.
        /// </summary>
        /// <param name="aboveIndex">The above index.</param>
        /// <returns>True if the data in the buffer is above the index specified</returns>
        public override bool HasData(int aboveIndex)
        {
            return (this.ValueOffset == 0) || (this.ValueOffset >= aboveIndex);
        }

        /// <summary>
        /// Writes the SecurityBufferKey to the supplied byte array.
        /// If an offset is specified, "valueOffset" specifies where the key is written
        /// and the 8 bytes of data associated with the header of Security Buffers are written at "offset",
        /// otherwise, the key is simply written at the position specified by valueOffset.
        /// </summary>
        public override void Write(byte[] data, int valueOffset, int offset = 0)
        {
            if (offset > 0)
            {
                this.ValueOffset = (Length > 0) ? valueOffset : 0;
                valueOffset = this.ValueOffset;

                // write the infobuffer
                data[offset++] = (byte)this.Length;
                data[offset++] = (byte)(this.Length >> 8);
                data[offset] = data[offset - 2];
                data[offset + 1] = data[offset - 1];
                offset += 2;
                data[offset++] = (byte)this.ValueOffset;
                data[offset] = (byte)(this.ValueOffset >> 8);
            }

            // and copy the value if there is one
            if (key != null)
            {
                this.ValueOffset = valueOffset;
                Buffer.BlockCopy(key, 0, data, valueOffset, key.Length);
            }
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("[");
            if (this.Key != null)
            {
                foreach (byte b in key)
                {
                    if (b < 0x10)
                        sb.Append("0").Append(b.ToString("X")).Append(",");
                    else
                        sb.Append(b.ToString("X")).Append(",");
                }
                if (sb.Length > 1)
                    sb.Length--;
            }
            sb.Append("]");
            return sb.ToString();
        }

    }

    /// <summary>
    /// A structure to represent and manipulate the "version" header of a security buffers frame.
    /// </summary>
    public struct SecurityBufferVersion
    {
        /// <summary>
        /// The SecurityBufferVersion major.
        /// </summary>
        public int Major;

        /// <summary>
        /// The SecurityBufferVersion minor.
        /// </summary>
        public int Minor;

        /// <summary>
        /// The SecurityBufferVersion build.
        /// </summary>
        public int Build;

        public SecurityBufferVersion(int major, int minor, int build)
        {
            this.Major = major;
            this.Minor = minor;
            this.Build = build;
        }

        public SecurityBufferVersion(byte[] data, int offset)
        {
            Major = data[offset];
            Minor = data[offset + 1];
            Build = BitConverterLE.ToUInt16(data, offset + 2);

            // bytes 5-7 should be 0 and byte 8 should be 15,
            // they are not validated here
        }

        public void Write(byte[] data, int offset)
        {
            int i = offset;
            data[i++] = (byte)this.Major;
            data[i++] = (byte)this.Minor;
            data[i++] = (byte)this.Build;
            data[i++] = (byte)(this.Build >> 8);
            data[i++] = 0;
            data[i++] = 0;
            data[i++] = 0;
            data[i] = 0xF;
        }

        public override string ToString()
        {
            return "[" + this.Major + "." + this.Minor + "." + this.Build + "]";
        }
    }
}
