/*
 * Wraps a document held as a file path, a stream or both, and fills in the missing side lazily:
 * DocumentStream opens the path read-only, while DocumentPath, when only a stream is held, caches
 * the path returned by StreamUtility.StreamToFile. Name and extension fall back to parts of the
 * path when not set. Dispose closes the held stream, and Delete disposes and then removes the file
 * at the stored path.
 */
using System;
using System.IO;
using Torvalix.BusinessObjects;

namespace Torvalix.BusinessObjects.Documents
{
	[Serializable]
	public class TorvalixDocument : ICloneable, IDisposable
	{
		#region Fields
		private Stream _stream;
		private bool _disposed;
		private string _documentPath;
		private string _documentName;
		private string _fileExt;
        /// <summary>
        /// ContentType reads "Unknown" until a value is assigned.
        /// </summary>
        private string _mime = "Unknown";
		#endregion

		#region Constructors
		public TorvalixDocument()
		{
			_stream = null;
			_documentPath = string.Empty;
			_documentName = string.Empty;
		}

		public TorvalixDocument(string path)
		{
			_documentPath = path;
			_stream = null;
			_documentName = string.Empty;
		}
		public TorvalixDocument(string name, string path)
		{
			_documentName = name;
			_documentPath = path;
			_stream = null;
		}
		public TorvalixDocument(Stream dataStream)
		{
			_stream = dataStream;
			_documentPath = string.Empty;
		}

		~TorvalixDocument()
		{
			Dispose(false);
		}
		#endregion

		#region Properties
		public virtual string FileExt
		{
			get
			{
				// An explicit extension wins; otherwise it is derived on each read and not cached,
				// e.g. a path of "docs\report.pdf" gives ".pdf", dot included.
				if ((_fileExt == null || _fileExt == string.Empty) && _documentPath != null && _documentPath != string.Empty)
					return Path.GetExtension(_documentPath);
				return _fileExt;
			}
			set{_fileExt= value;}
		}

		public virtual string DocumentName
		{
			get
			{
				if (_documentName == null || _documentName == string.Empty)
				{
                    return string.IsNullOrEmpty(_documentPath) ? "Msg.DefaultDocumentName" :
                        Path.GetFileName(_documentPath);
				}
				return _documentName;
			}
			set{_documentName = value;}
		}

		public virtual Stream DocumentStream
		{
			get
			{
				if (_stream == null && _documentPath != null && _documentPath != string.Empty)
				{
					// The stream is opened once and cached, so later reads return the same
					// instance at whatever position earlier readers left it.
					_stream = new FileStream(_documentPath, FileMode.Open, FileAccess.Read, FileShare.Read);
				}
				return _stream;
			}
		}

		public virtual string DocumentPath
		{
			get
			{
				if (string.IsNullOrEmpty(_documentPath) && _stream != null)
				{
					_documentPath = StreamUtility.StreamToFile(_stream);
				}
				return _documentPath;
			}
			set
			{
				_documentPath = value;
			}
		}

		public string ContentType
		{
			get
			{
				return _mime;
			}
			set
			{
				_mime = value;
			}
		}
		#endregion

		#region Methods
		[Obsolete("It is always a file stream")]
		public static Stream LoadOutputMemoryStream(Stream fileStream)
		{
			if (fileStream == null)
			{
				throw new ArgumentNullException("fileStream");
			}

			// The copy runs in 8192-byte chunks until Read returns 0, then rewinds. The source is
			// closed even if copying throws, and the caller owns the returned stream.
			Stream memoryStream = new MemoryStream();
			try
			{
				int bufferSize = 8192;
				byte[] buffer = new byte[bufferSize];
				int bytesRead = fileStream.Read(buffer, 0, bufferSize);
				while (bytesRead > 0)
				{
					memoryStream.Write(buffer, 0, bytesRead);
					bytesRead = fileStream.Read(buffer, 0, bufferSize);
				}
			}
			finally
			{
				if (memoryStream.CanSeek)
				{
					memoryStream.Position = 0L;
				}
				fileStream.Close();
			}
			return memoryStream;
		}

		private void Dispose(bool disposing)
		{
			// Both Dispose and the finalizer run this same close, and the flag keeps it from
			// running twice.
			if (!_disposed && _stream != null)
			{
				_stream.Close();
				_stream = null;
			}
			_disposed = true;
		}

		private void LoadDocumentStream(string path)
		{
			if (path != null && File.Exists(path))
			{
				_stream = new FileStream(path, FileMode.Open);
			}
		}
		#endregion

		#region ICloneable Members

		public object Clone()
		{
			// Reading DocumentPath here can write the source's stream to a file first. The clone
			// gets metadata and the path but no stream.
			TorvalixDocument doc = new TorvalixDocument()
			{
				ContentType = ContentType,
				DocumentName = DocumentName,
				DocumentPath = DocumentPath,
				FileExt = FileExt
			};
			return doc;
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		public void Delete()
		{
            this.Dispose();
            // Reads the field, not the property, so a stream-only document starts no file write
            // here.
            if (!string.IsNullOrEmpty(_documentPath))
                File.Delete(_documentPath);
		}

		#endregion

	}
}
