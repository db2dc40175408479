namespace SqlNormalization
{
	internal sealed class Segment : RateSample
	{
		private PaddingBuffer buffer = new PaddingBuffer();
		private long timestamp = -1L;
		private long timestampEcho = -1L;
		public double sendTime = 0d;
		public int retransmitCount = 0;
		public Segment previous = null;
		public Segment next = null;
		internal Segment()
		{
		}
		public Segment(int flags, int reserved1, int reserved2, long timestamp, long timestampEcho)
		{
			byte header = (byte)((flags | 64) & 255);
			this.buffer.WriteByte(header);
			this.buffer.WriteShort(0);
			this.buffer.WriteInt(timestamp);
			this.buffer.WriteInt(timestampEcho);
			this.buffer.WriteShort(0);
			this.timestamp = timestamp;
			this.timestampEcho = timestampEcho;
		}
		public Segment(byte[] packet)
		{
			this.buffer.Load(packet);
			this.timestamp = this.buffer.ReadInt(3);
			this.timestampEcho = this.buffer.ReadInt(7);
		}
		public int GetTotalLength()
		{
			return this.buffer.ReadShort(1);
		}
		public int GetDataLength()
		{
			return this.buffer.ReadShort(11) & 65535;
		}
		public override int GetSize()
		{
			return this.buffer.GetLength();
		}
		public long GetTimestamp()
		{
			return this.timestamp;
		}
		public long GetTimestampEcho()
		{
			return this.timestampEcho;
		}
		public bool IsSyn()
		{
			return (this.buffer.ReadByte(0) & 1) == 1;
		}
		public bool IsAck()
		{
			return (this.buffer.ReadByte(0) & 2) == 2;
		}
		public bool IsEack()
		{
			return (this.buffer.ReadByte(0) & 4) == 4;
		}
		public bool IsRst()
		{
			return (this.buffer.ReadByte(0) & 8) == 8;
		}
		public bool IsNul()
		{
			return (this.buffer.ReadByte(0) & 16) == 16;
		}
		public long[] GetEackSequences()
		{
			int count = (this.GetTotalLength() - 13) / 4;
			long[] sequences = new long[count];
			for(int index = 0; index < count; index++)
			{
				sequences[index] = this.ReadTimestamp(13 + index * 4);
			}
			return sequences;
		}
		public void SetFlags(int value)
		{
			this.buffer.WriteShort(value);
		}
		public void SetTimestamp(long value)
		{
			this.buffer.WriteInt(value);
		}
		public void WriteBytes(byte[] bytes)
		{
			this.buffer.Write(bytes);
		}
		public void WriteRange(byte[] bytes, int offset, int length)
		{
			this.buffer.Write(bytes, offset, length);
		}
		public void SetHeaderLength()
		{
			this.buffer.SetShort(1, this.buffer.GetLength());
		}
		public byte[] ToBytes()
		{
			this.UpdateDataLength();
			return this.buffer.ToArray();
		}
		public byte[] GetPayload()
		{
			int length = this.GetDataLength();
			byte[] payload;
			if(length == 0)
			{
				payload = Segment.emptyBytes;
			}
			else
			{
				payload = this.buffer.ReadBytes(this.GetTotalLength(), length);
			}
			return payload;
		}
		public int ReadField(int offset)
		{
			return this.buffer.ReadShort(offset);
		}
		public long ReadTimestamp(int offset)
		{
			return this.buffer.ReadInt(offset);
		}
		private void UpdateDataLength()
		{
			this.buffer.SetShort(11, this.buffer.GetLength() - this.GetTotalLength());
		}
		public string Describe(bool outgoing)
		{
			string prefix = outgoing ? "SEND: " : "RECV: ";
			return this.Format(prefix);
		}
		private string Format(string prefix)
		{
			prefix += "[";
			ItemList text = new ItemList();
			text.Start(prefix);
			if(this.IsSyn())
			{
				text.Append("SYN");
			}
			if(this.IsAck())
			{
				if(text.GetLength() > prefix.Length)
				{
					text.Append(",");
				}
				text.Append("ACK");
			}
			if(this.IsEack())
			{
				if(text.GetLength() > prefix.Length)
				{
					text.Append(",");
				}
				text.Append("EACK");
			}
			if(this.IsNul())
			{
				if(text.GetLength() > prefix.Length)
				{
					text.Append(",");
				}
				text.Append("NUL");
			}
			if(this.IsRst())
			{
				if(text.GetLength() > prefix.Length)
				{
					text.Append(",");
				}
				text.Append("RST");
			}
			if(this.GetDataLength() > 0)
			{
				if(text.GetLength() > prefix.Length)
				{
					text.Append(",");
				}
				text.Append("DATA");
			}
			text.Append("] Seq=");
			text.AppendLong(this.GetTimestamp());
			text.Append(", Ack=");
			text.AppendLong(this.GetTimestampEcho());
			if(this.IsSyn())
			{
				text.Append(", MaxOutstandingSegments=");
				text.AppendInt(this.ReadField(13));
				text.Append(", MaxSegmentSize=");
				text.AppendInt(this.ReadField(15));
				text.Append(", Options=");
				text.AppendValue(this.ReadField(17));
			}
			if(this.IsEack())
			{
				long[] sequences = this.GetEackSequences();
				for(int index = 0; index < sequences.Length; index++)
				{
					if(index > 0)
					{
						text.Append(",");
					}
					else
					{
						text.Append(", EACK=");
					}
					text.AppendLong(sequences[index]);
				}
			}
			text.Append(", DataLen=");
			text.AppendInt(this.GetDataLength());
			return text.GetText();
		}
		public static bool HasValidLengths(byte[] packet)
		{
			int headerLength = ((int)packet[1] & 255) << 8 | ((int)packet[2] & 255);
			int dataLength = ((int)packet[11] & 255) << 8 | ((int)packet[12] & 255);
			return headerLength + dataLength == packet.Length;
		}
		public static bool HasFinFlag(byte[] packet)
		{
			return (packet[0] & 1) == 1;
		}
		public override string ToString()
		{
			return base.ToString() + " " + this.Format("") + " RetransmitCount:" + this.retransmitCount;
		}
		public static byte[] emptyBytes = new byte[0];
	}
}
