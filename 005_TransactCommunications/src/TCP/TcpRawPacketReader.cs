namespace Transact.Communications.TCP
{
	using System;

	internal class TcpRawPacketReader
	{
		///<summary>
		///Size of the serialized tcp packet header.
		///</summary>
		internal static readonly int HeaderSize = 3;

		private TcpPacketHeader _Header;		
		private int _BytesLeftToRead;
		private bool _HaveHeader;
		private bool _PacketComplete;
		private byte[] _ReceiveBuffer;
		internal byte[] _PacketBuffer;

		internal int _LastHeaderPosition;
		internal int _LastBufferPosition;
		internal byte[] _PacketHeader;
		private int _ReceiveBufferSize;

		///<summary>
		///Id of the packet contained in the packet buffer.
		///</summary>
		public int PacketType
		{
			get
			{
				return this._Header._PacketType;
			}
		}

		///<summary>
		///Size of the packet contained in the packet buffer.
		///</summary>
		public int PacketSize
		{
			get
			{
				return this._Header._PacketSize;
			}
		}

		///<summary>
		///Bytes left to be read to satisfy the packet size requirement.
		///</summary>
		public int BytesLeftToRead
		{
			get
			{
				return this._BytesLeftToRead;
			}
		}

		///<summary>
		///True if we have read the packet header.
		///Identifies a new packet.
		///</summary>
		public bool HaveHeader
		{
			get
			{
				return this._HaveHeader;
			}
		}

		///<summary>
		///True if we have read in all the bytes to satisfy the packet size.
		///</summary>
		public bool PacketComplete
		{
			get
			{
				return this._PacketComplete;
			}
		}

		///<summary>
		///Read Buffer.  The underline array that tcp is reading into.
		///</summary>
		public byte[] ReceiveBuffer
		{
			get
			{
				return this._ReceiveBuffer;
			}
		}

		///<summary>
		///Packet header for the current packet being read.
		///</summary>
		public byte[] PacketHeader
		{
			get
			{
				return this._PacketHeader;
			}
		}

		private byte[] GetDataBytes()
		{
			return this._PacketBuffer;
		}

		///<summary>
		///Data portion of the packet.  Should be a completed packet type.
		///</summary>
		public byte[] DataBuffer
		{
			get
			{
				if (this.PacketComplete)
				{
					return GetDataBytes();
				}
				else
				{
					return new byte[0];
				}
			}
		}

		///<summary>
		///Size of read buffer that remaining bytes or a new packet is read into.
		///</summary>
		public int ReceiveBufferSize
		{
			get
			{
				return this._ReceiveBufferSize;
			}
		}

		~TcpRawPacketReader()
		{
		}

		///<summary>
		///Default Constructor.
		///</summary>
		///<param name="receiveBufferSize">Size of the buffer to read into.  need not be same size as tcp stack's buffer.</param>
		public TcpRawPacketReader(int receiveBufferSize)
		{
			this._PacketComplete = false;
			this._HaveHeader = false;
			this._LastHeaderPosition = 0;
			this._LastBufferPosition = 0;

			this._ReceiveBufferSize = receiveBufferSize;

			this._PacketHeader = new byte[HeaderSize];
			this._ReceiveBuffer = new byte[this._ReceiveBufferSize];
		}

		///<summary>
		///Creates an instance of a tcp reader with a buffer already read in for the first packet.
		///</summary>
		///<param name="buffer">Initial buffer.</param>
		///<param name="length">Length of elements in buffer.</param>
		///<param name="receiveBufferSize">Size of tcp stack's buffer.</param>
		public TcpRawPacketReader(byte[] buffer, int length, int receiveBufferSize)
		{
			this._PacketComplete = false;
			this._HaveHeader = false;
			this._LastHeaderPosition = 0;
			this._LastBufferPosition = 0;

			this._ReceiveBufferSize = receiveBufferSize;

			this._ReceiveBuffer = new byte[this._ReceiveBufferSize];
			this._PacketHeader = new byte[HeaderSize];

			Buffer.BlockCopy(buffer, 0, this._ReceiveBuffer, 0, length);
		}

		///<summary>
		///A way to use the same reader object; and lay a new packet over top of it.
		///</summary>
		///<param name="buffer">Initial buffer.</param>
		///<param name="length">Length of elements in buffer.</param>
		///<returns>Bytes left over beyond the current packet.</returns>
		public byte[] NewPacket(byte[] buffer, int length)
		{
			this._PacketComplete = false;
			this._HaveHeader = false;
			this._LastHeaderPosition = 0;
			this._LastBufferPosition = 0;
			this._BytesLeftToRead = 0;
			Buffer.BlockCopy(buffer, 0, this._ReceiveBuffer, 0, length);
			return Append(length);
		}

		///<summary>
		///Processes the bytes read into the receive buffer for the current packet.
		///</summary>
		///<param name="length">Length of elements in buffer.</param>
		///<returns>Bytes left over beyond the current packet.</returns>
		public byte[] Append(int length)
		{
			byte[] leftOver = new byte[0];

			if (!this._HaveHeader)
			{
				leftOver = ProcessHeader(length);
			}
			else
			{
				leftOver = ProcessDataBlock(length);
			}

			if (this._HaveHeader)
			{				
				if (this._BytesLeftToRead == 0)
				{
					this._PacketComplete = true;
				}
			}

			return leftOver;
		}

		private byte[] ProcessDataBlock(int length)
		{
			byte[] leftOver = new byte[0];

			// if the read length is the same number of bytes that we are looking for...
			if (length == this._BytesLeftToRead)
			{
				Buffer.BlockCopy(this._ReceiveBuffer, 0, this._PacketBuffer, this._LastBufferPosition, length);
				this._LastBufferPosition = this._LastBufferPosition + length;
				this._BytesLeftToRead = this._BytesLeftToRead - length;
				return leftOver;
			}
			// if the read length is greater than the number of bytes that we are
			// looking for, then we have more data to look at, so read in what we need
			// and return the remainder.
			else if (length > this._BytesLeftToRead)
			{
				Buffer.BlockCopy(this._ReceiveBuffer, 0, this._PacketBuffer, this._LastBufferPosition, this._BytesLeftToRead);
				leftOver = new byte[length - this._BytesLeftToRead];
				Buffer.BlockCopy(this._ReceiveBuffer, this._BytesLeftToRead, leftOver, 0, length - this._BytesLeftToRead);
				this._LastBufferPosition = this._LastBufferPosition + this._BytesLeftToRead;
				this._BytesLeftToRead = this._BytesLeftToRead - this._BytesLeftToRead;
				return leftOver;
			}
			// if the length is less than what we need; then just read in the next 
			// chunk and keep going.
			else if (length < this._BytesLeftToRead)
			{
				Buffer.BlockCopy(this._ReceiveBuffer, 0, this._PacketBuffer, this._LastBufferPosition, length);
				this._LastBufferPosition = this._LastBufferPosition + length; 
				this._BytesLeftToRead = this._BytesLeftToRead - length;
				return leftOver;
			}
			return leftOver;
		}

		private byte[] ProcessHeader( int length )
		{
			byte[] leftOver = new byte[0];
			int remainder = 0;
			int start = 0;

			if (!(length < HeaderSize - this._LastHeaderPosition))
			{				
				Buffer.BlockCopy(this._ReceiveBuffer, 0, this._PacketHeader, this._LastHeaderPosition, HeaderSize - this._LastHeaderPosition);
				remainder = length - (HeaderSize - this._LastHeaderPosition);
				start = start + HeaderSize - this._LastHeaderPosition;
				this._LastHeaderPosition = this._LastHeaderPosition + (HeaderSize - this._LastHeaderPosition);
			}
			else if (length < HeaderSize - this._LastHeaderPosition)
			{				
				Buffer.BlockCopy(this._ReceiveBuffer, 0, this._PacketHeader,this._LastHeaderPosition, length);
				this._LastHeaderPosition = this._LastHeaderPosition + length;
				start = start + length;
				remainder = 0;
			}

			if (this._LastHeaderPosition == HeaderSize)
			{
				this._HaveHeader = true;
				this._Header = (TcpPacketHeader) Transact.Utilities.Serialize.Serializers.RawDeserialize(this._PacketHeader, typeof( TcpPacketHeader ));
				this._BytesLeftToRead = this._Header._PacketSize;
				this._PacketBuffer = new byte[this._Header._PacketSize];

				if ( remainder == this._BytesLeftToRead )
				{
					Buffer.BlockCopy(this._ReceiveBuffer, start, this._PacketBuffer, 0, this._BytesLeftToRead );
					this._LastBufferPosition = this._BytesLeftToRead;
					this._BytesLeftToRead = this._BytesLeftToRead - this._BytesLeftToRead ;					
					return leftOver;
				}
				else if ( remainder > this._BytesLeftToRead )
				{
					Buffer.BlockCopy(this._ReceiveBuffer, start, this._PacketBuffer, 0, this._BytesLeftToRead );
					leftOver = new byte[remainder - this._BytesLeftToRead];
					this._LastBufferPosition = this._BytesLeftToRead;
					remainder = remainder - this._BytesLeftToRead;
					Buffer.BlockCopy (this._ReceiveBuffer, start + this._BytesLeftToRead, leftOver, 0, remainder);
					this._BytesLeftToRead = this._BytesLeftToRead - this._BytesLeftToRead ;					
					return leftOver;
				}
				else if ( remainder == 0 )
				{
					return leftOver;
				}
				else if (remainder < this._BytesLeftToRead)
				{
					Buffer.BlockCopy(this._ReceiveBuffer, start, this._PacketBuffer, 0, remainder );
					this._LastBufferPosition = remainder;
					this._BytesLeftToRead = this._BytesLeftToRead - remainder;					
					return leftOver;
				}
			}
			return leftOver;
		}

		///<summary>
		///Describes the current state of the reader.
		///</summary>
		///<returns></returns>
		public override string ToString()
		{
			return "PacketType(" + this._Header._PacketType + ") PacketSize(" + this._Header._PacketSize + ") BytesLeftToRead(" + this._BytesLeftToRead + ") HaveHeader(" + this._HaveHeader + ")";
		}
	}
}
