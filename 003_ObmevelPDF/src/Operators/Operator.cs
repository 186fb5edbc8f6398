/*
 * Buffers content-stream operators in a private stream. Subclasses write only after Open sets the
 * active flag, and each write marks the buffer as non-empty.
 */
using System.IO;

namespace Obmevel.PDF.Operators
{
	public class Operator
	{
		protected MemoryStream _stream;
		protected Writer       _writer;
		protected bool         _active;
		protected bool         _empty;

		public Operator()
		{
			_stream = new MemoryStream();
			_writer = new Writer(_stream);
			_active = false;
			_empty  = true;
		}

		public virtual void Open()
		{
			_active = true;
		}

		public virtual void Close()
		{
			_active = false;
		}

		public bool Active
		{
			get { return _active; }
		}

		public bool Empty
		{
			get { return _empty; }
		}

		public void FlushWrite(Writer writer)
		{
			if(!_empty)
			{
				writer.WriteUnchecked(_stream.ToArray());
				// A fresh buffer replaces the flushed one, so the same bytes are never copied out
				// twice.
				_stream = new MemoryStream();
				_writer = new Writer(_stream);
				_empty  = true;
			}
		}
	}
}
