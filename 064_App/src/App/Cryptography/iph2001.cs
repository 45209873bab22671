using System;
using System.IO;

namespace App.Cryptography
{
	#region Queue
	/// <summary>
	/// A simple integer queue implementation based off of int array.
	/// </summary>
	internal sealed class IntQueue
	{
		#region Public properties
		public SftpFileAttributes Observer = null;
		#endregion


		#region Private fields
		// the size of the queue
		private int size = 128;

		// the array backing up the queue
		private int[] items = null;

		// the number of items currently on the queue
		private int count = 0;

		// temporary variable
		private int temporary = 0;
		#endregion


		#region Construction
		internal IntQueue()
		{
			items = new int[size];
		}
		#endregion


		/// <summary>
		/// Insert an item into the queue.
		/// </summary>
		/// <param name="item">the item to be inserted to the end of queue</param>
		/// <returns>0 indicating success and 1 for failure</returns>
		public int Enqueue(int item)
		{
			// A full queue rejects the item with 1 instead of growing or overwriting. Callers must
			// check the result, because the item is silently dropped.
			if (count < size)
			{
				items[count] = item;
				count++;
				return 0;
			}
			else
			{
				return 1;
			}
		}


		/// <summary>
		/// Removes the item from the queue if it is the first item on the queue
		/// </summary>
		/// <param name="item">the item to be removed from the queue</param>
		/// <returns>0 indicating success and 1 for failure</returns>
		public int Remove(int item)
		{
			// Only the head can be removed. An item deeper in the queue, or any call on an empty
			// queue, returns 1 and leaves the queue unchanged.
			if (count > 0 && items[0] == item)
			{
				// Shifts every remaining item down one slot, so removal costs O(count). With items
				// 5,7,9 removing 5 leaves 7,9 in slots 0 and 1.
				for (int i = 1; i < count; i++)
				{
					items[i - 1] = items[i];
				}
				count--;
				return 0;
			}
			else
			{
				return 1;
			}
		}


		/// <summary>
		/// Returns the first item on the queue, or -1 if the queue is empty.
		/// </summary>
		internal int Peek()
		{
			// -1 doubles as the empty marker, so a stored -1 at the head cannot be told apart from
			// an empty queue without checking Count.
			return count > 0 ? items[0] : -1;
		}


		/// <summary>
		/// Is queue full?
		/// </summary>
		internal bool IsFull()
		{
			return count == size;
		}


		/// <summary>
		/// Number of items currently on the queue
		/// </summary>
		internal int Count()
		{
			return count;
		}


		/// <summary>
		/// Returns the value of a temporary variable
		/// </summary>
		internal int GetCapacity()
		{
			// This returns the value last passed to SetCapacity, not the queue's size or its array
			// length.
			return this.temporary;
		}


		/// <summary>
		/// Sets a temporary variable to the specified value
		/// </summary>
		internal int SetCapacity(int value)
		{
			this.temporary = value;
			return 0;
		}


		/// <summary>
		/// Changes the size of the queue
		/// </summary>
		internal int SetLimit(int value)
		{
			size = value;
			if (value > items.Length)
				Array.Resize(ref items, value);
			// The backing array grows when the bound exceeds it and never shrinks. Shrinking below
			// the current count makes IsFull false while Enqueue still refuses.
			return 0;
		}

	}
	#endregion

	#region Transfer
	/// <summary>
	/// Holds the state of a single file transfer: the handle, start byte,
	/// sizes, progress counters and the local streams in use.
	/// </summary>
	internal sealed class TransferState
	{

		#region Public Method Wrappers
		public void SetBuffer(byte[] value)
		{
			this.handle = value;
		}
		public byte[] GetBuffer() {
            return this.handle; }
		public long GetStartByte() {
            return startByte; }
		public void SetStartByte(long value)
		{
			startByte = value;
		}
		public long GetOffset() {
            return offset; }
		public void SetOffset(long value)
		{
			offset = value;
		}
		public long GetFileSize() {
            return fileSize; }
		public void SetFileSize(long value)
		{
			fileSize = value;
		}
		public long GetContentLength() {
            return contentLength; }
		public void SetContentLength(long value)
		{
			contentLength = value;
		}
		public long GetBytesRead() {
            return bytesRead; }
		public void SetBytesRead(long value)
		{
			bytesRead = value;
		}
		public DataStream GetStream() {
            return stream; }
		public DataStream GetBackupStream() {
            return uploadStream; }
		public bool IsIdle() {
            return idle; }
		public DateFormatter GetErrorHandler() {
            return errorHandler; }
		public void SetErrorHandler(DateFormatter value)
		{
			errorHandler = value;
		}
		public long GetTotalBytes() {
            return totalBytes; }
		public void AddTotalBytes(long value)
		{
			totalBytes += value;
		}
		public long GetElapsedTicks() {
            return elapsedTicks; }
		public void AddElapsedTicks(long value)
		{
			elapsedTicks += value;
		}
		public void SetFileName(string value)
		{
			fileName = value;
		}
		public string GetFileName() {
            return fileName; }
		public void SetLocalFile(string value)
		{
			localFile = value;
		}
		public string GetLocalFile() {
            return localFile; }
		#endregion


		#region Private fields
		private byte[] handle = null; // handle
		private long startByte = 0; // startbyte
		private long offset = 0; // autoresume
		private long totalBytes = 0; // transfereddata
		private long elapsedTicks = 0; // eventtransfereddata
		private long bytesRead = 0;
		private long fileSize = 0; // potentialsize
		private long contentLength = 0; // size
		private bool idle = true;
		private DataStream stream = null; // local stream
		private DataStream uploadStream = null; // stream to upload
		private bool closeStreams = true; // close streams created locally
		private DateFormatter errorHandler = null;
		private string fileName = ""; // remoteName
		private string localFile = ""; // localName
		#endregion


		#region Fields
		// Queue for writing/reading data
		public IntQueue Chunks = new IntQueue();

		// Index into the path name of the current file
		public long Index = 0;
		#endregion


		/// <summary>
		/// Constructor should only be called by inner classes. This type
		/// is created internally.
		/// </summary>
		internal TransferState(string remoteName, byte[] fileHandle)
		{
			fileName = remoteName; // remoteName
			this.handle = fileHandle; // handle
		}


		/// <summary>
		/// Closes local file stream. 
		/// </summary>
		public void CloseStreams()
		{
			if (stream != null)
			{
				try
				{
					// close file
					stream.w();
				}
				catch (IOException)
				{
					// close failures are ignored
				}
				// When the stream was handed in with close=false, its owner keeps responsibility
				// for it. Only the first call runs in that case, and the reference is still
				// dropped.
				if (closeStreams)
				{
					try
					{
						// close the stream itself, if stream was created locally
						stream.k();
					}
					catch (IOException)
					{
						// close failures are ignored
					}
				}
				// and make sure its not used
				stream = null;
			}
			if (uploadStream != null)
			{
				if (closeStreams)
				{
					try
					{
						// close the stream itself, if stream was created locally
						uploadStream.k();
					}
					catch (IOException)
					{
						// close failures are ignored
					}
				}
				// and make sure its not used
				uploadStream = null;
			}
			// Idle is restored even if closing failed, because close IOExceptions are swallowed
			// above.
			idle = true;
		}


		/// <summary>
		///  Prepares for a local file download. Checks if the local file
		///  already exists and if so and <paramref name="overwrite"/> = false throw an exception, 
		///  otherwise overwrite the file.
		///  Checks for the possibility of a partial download and opens the file
		///  in a manner to enable resume.
		/// </summary>
		public void Open(string path, bool overwrite)
		{
			LocalFileInfo fileInfo;
			string message;
			// An empty path leaves stream null but still marks the state busy, so data can then
			// arrive through SetStream.
			if (path.Length > 0)
			{
				// local file is specified, open it as a stream
				fileInfo = new LocalFileInfo(path); // only used to check for file existence
				// The existence check applies only to fresh downloads. With startByte > 0 an
				// existing file is expected, because the transfer resumes into it.
				if (!overwrite && fileInfo.s() && (startByte == 0))
				{
					message = "Cannot download file: LocalFile exists and Overwrite is set to false.";
					throw new SshException(1108, message);
				}
				// Resuming needs the partial file on disk, so a missing file combined with a start
				// byte is rejected before anything is created.
				if (startByte > 0 && !fileInfo.s())
				{
					// trying to resume downloading a file that doesn't exist
					message = "Cannot download file: LocalFile does not exist and StartByte > 0";
					throw new SshException(1107, message);
				}
				try
				{
					// The second argument is true when the file must be kept rather than
					// truncated, either because overwrite is off or because a resume is in
					// progress. For example overwrite=true with startByte=0 gives false, which
					// replaces the file.
					stream = new FileWriteStream(path, !overwrite || startByte > 0); 
				}
				catch (IOException ex)
				{
					message = "Cannot create file: " + SshException.Q(ex);
					throw new SshException(306, message);
				}
			}
			// else if LocalFile is empty, we don't need to create a file

			// and record various stuff for future referral
			localFile = path; // localName
			// A stream opened here belongs to this state, so CloseStreams is allowed to close it.
			closeStreams = true; // close the file we just opened
			idle = false;
		}


		/// <summary>
		/// Prepares for a local file upload: checks that the local file exists,
		/// reports its size, opens it for readback and seeks to the start byte.
		/// </summary>
		public static DataStream OpenForUpload(string path, long[] size, long start)
		{
			DataStream result = null;
			string message;
			LocalFileInfo fileInfo;
			IOException error;
			if (path.Length == 0)
			{
				message = "You must set LocalFile or UploadStream before attempting to upload.";
				throw new SshException(1107, message);
			}
			fileInfo = new LocalFileInfo(path);
			if (!fileInfo.s())
			{
				message = "Cannot upload file: LocalFile does not exist.";
				throw new SshException(1107, message);
			}
			// The size is returned through the one-element array, so the caller must pass an array
			// of length at least 1. It is read before the file is opened, so it reflects the file
			// at the time of the check.
			size[0] = fileInfo.j(); // upload file size

			// local file specified, open it as a stream
			try
			{
				result = new FileReadStream(path);
			}
			catch (IOException openError)
			{
				error = openError;
				message = "Cannot open LocalFile: " + SshException.Q(error);
				throw new SshException(303, message);
			}
			// A start of 0 or less skips the seek and the upload begins at the file's first byte.
			if (start > 0)
			{
				try
				{
					// if startbyte is specified, seek into it
					result.Ug(start); // seek start
				}
				catch (IOException seekError)
				{
					error = seekError;
					message = "Cannot seek into LocalFile: " + SshException.Q(error);
					throw new SshException(303, message);
				}
			}
			return result;
		}


		/// <summary>
		/// Record various stuff for future referral. If the stream is local, do not close it as it is
		/// being used in the transfer.
		/// </summary>
		public void SetStream(DataStream value, bool close)
		{
			// Replaces any current stream without closing it; call CloseStreams first if the old
			// stream must be released.
			idle = false;
			stream = value; // local stream
			closeStreams = close; // close stream
		}

		/// <summary>
		/// Prepares for an upload. Records the local file name and the stream
		/// to upload, and resets the resume offset.
		/// </summary>
		public void SetResumeStream(string path, DataStream value, bool close)
		{ // for upload
			localFile = path; // localName
			idle = false;
			uploadStream = value; // stream to upload
			closeStreams = close; // close upload stream
			// Every new upload restarts the resume offset at zero.
			offset = 0; // autoresume
		}

	}
	#endregion

	#region Handle
	/// <summary>
	/// Base class for transfer requests. Records the request state, status
	/// and errors, and attaches itself to a session.
	/// </summary>
	internal class TransferSession : ISubsystemHandler
	{
		#region Request

		#region Protected fields
		// flags whether cancellation was requested
		protected internal bool CancelRequested = false;

		// flags whether the request is attached to a session
		protected internal bool Active = false;

		// retry counter
		protected internal int RetryCount = 0;

		// string associated with the request
		protected internal string Tag = "";

		// integer status of the request
		protected internal int StatusCode = 0;

		// the session this request is attached to
		protected internal SecureTransferSession Connection = null;

		// attribute list of the request
		protected internal object Context = null;

		// an sftp error if one exists
		protected internal SshException Error = null; // error
		#endregion


		#region Construction
	
		public TransferSession(string name) : base(null, "session", name)
		{

		}

		public TransferSession(SshSessionBase session, string type, string name) : base(session, type, name)
		{

		}

		#endregion


		#region Public methods
		/// <summary>
		/// Sets whether cancellation was requested
		/// </summary>
		public void SetCancelRequested(bool value)
		{
			CancelRequested = value;
		}


		/// <summary>
		/// Indicates whether cancellation was requested
		/// </summary>
		public bool IsCancelRequested()
		{
			return CancelRequested;
		}


		/// <summary>
		/// Indicates whether the request is attached to a session
		/// </summary>
		public bool IsActive()
		{
			return Active;
		}


		/// <summary>
		/// Returns the status code of the request
		/// </summary>
		public int GetStatus()
		{
			return StatusCode;
		}


		/// <summary>
		/// Records external errors
		/// </summary>
		public void SetError(int code, string message)
		{
			// Replaces any earlier error, so only the most recent one is kept.
			Error = new SshException(code, message);
		}

		#region Connecting and closing
		public virtual void Attach(SecureTransferSession session)
		{
			Active = true;
			this.Connection = session;
			// Connection must be set before this line, because Context is read from it. A null
			// session fails here after Active has already been set to true.
			Context = this.Connection.zs;
			W((SshSessionBase)session);
			b(false);
			F( false);

			// register the request with the session's channels
			wm_Register(session);

			// SftpSession2 instances register but open no channel of their own here.
			if (!(this is SftpSession2))
				session.SendChannelOpen((ISubsystemHandler)this, (object[])null);
		}
		private void wm_Register(SecureTransferSession session)
		{
			// The request is keyed by N(), with null mapped to an empty string, so unnamed
			// requests share one key in the session's channel table.
			ThreadHelper.t((System.Collections.IDictionary)session.GetChannels(), (object)(N() ?? ""), (object)this);
		}
		public void Detach()
		{
			// Restores every request field to its constructed default so the object can be
			// attached again; Tag is the only field kept.
			Active = false;
			CancelRequested = false;
			RetryCount = 0;
			StatusCode = 0;
			this.Connection = null;
			Context = null;
			Error = null;
			W((SshSessionBase)null);
		}
		public virtual void OnOpen()
		{
		}
		#endregion


		#region Call-backs
		//to be implemented in derived class if needed
		public virtual void OnSessionChanged(TransferSession session)
		{
		}
		public virtual void OnClosing()
		{
		}
		public virtual void OnFinished()
		{
		}
		public virtual void OnFinishedWith(SftpPacket packet)
		{
		}
		public virtual void OnResume(string name, SftpPacket packet, bool[] handled)
		{
		}
		public virtual void OnProgress(SftpPacket packet)
		{
		}
		#endregion


		#endregion
		#endregion
	}
	#endregion
}
