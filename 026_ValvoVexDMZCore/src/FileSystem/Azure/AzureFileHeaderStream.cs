/*
 * Reads or writes one Azure block blob, with the mode fixed at construction through OpenRead or
 * OpenWrite. In read mode the blob length is fetched up front. Read serves bytes from one
 * block-sized buffer while a second buffer is filled by an asynchronous ranged download, and the
 * two are swapped when the first runs dry. In write mode Write fills a block-sized buffer and
 * starts an asynchronous block upload each time it is full, and WriteHeader puts a separate header
 * block. Close uploads the remainder, waits for the uploads and commits the collected block ids,
 * so the blocks only become the blob's content at Close.
 */
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Azure.Storage.Shared.Protocol;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core.FileSystem.Azure
{
  public class AzureFileHeaderStream : FileHeaderStream
  {
    /// <summary>
    /// Size of each buffer, and the most bytes sent per block upload or requested per ranged
    /// download.
    /// </summary>
    private readonly int _maxBytesPerBlock;
    private readonly ILogger _logger;
    /// <summary>
    /// Block id reserved by AddObjectData for buffered data. WriteBlock uses it instead of creating
    /// a new id, so the id already listed is the one uploaded.
    /// </summary>
    string _nextId = null;
    /// <summary>
    /// Active buffer. In write mode it holds bytes awaiting upload; in read mode it holds the block
    /// that Read copies from.
    /// </summary>
    byte[] _blockBuffer;
    int _blockBufferByteCount = 0;
    /// <summary>
    /// Download target for the next block, allocated on the first download and then swapped with
    /// _blockBuffer.
    /// </summary>
    byte[] _blockBuffer2;
    int _blockBuffer2ByteCount = 0;
    /// <summary>
    /// Pending download into _blockBuffer2, or null when none has been started.
    /// </summary>
    Task<int> _bufferingTask = null;
    int _blockBufferReadCount = 0;
    /// <summary>
    /// Total bytes returned by Read. It is compared with _fileSize to detect the end and is the
    /// base for the next download offset.
    /// </summary>
    long _readByteCount = 0;
    long _fileSize;
    /// <summary>
    /// Ids in the order passed to PutBlockList, which sets the order of the blob's content.
    /// </summary>
    List<string> _blockIds = new List<string>();
    string _headerBlockId = null;
    CloudBlockBlob _cloudBlockBlob;
    bool _canRead = false;
    bool _canWrite = false;
    bool _canSeek = false;
    bool _uploadFinalized = false;
    // Having numUploadTasks >= maxConcurrentUploads forces Write() to wait for one upload to complete
    // before uploading any more data.
    SemaphoreSlim _uploadTaskSemaphore = new SemaphoreSlim(3, 3);
    /// <summary>
    /// Uploads that Close waits for before committing. It gains one entry per uploaded block.
    /// </summary>
    List<Task> _uploadTasks = new List<Task>();
    int _numUploadTasks = 0;
    const int TASK_WAIT_MS = 600000; // 10 minutes

    enum Mode
    {
      Read,
      Write
    }
    Mode _mode;

    #region Construction / Destruction

    /// <summary>
    /// Only the first buffer is allocated here. In read mode LoadSize runs now, so a missing blob
    /// fails inside OpenRead; in write mode _fileSize stays 0.
    /// </summary>
    private AzureFileHeaderStream(AzureBlobSettings settings, CloudBlockBlob blob, Mode mode, ILogger logger)
    {
      _cloudBlockBlob = blob;
      _maxBytesPerBlock = settings.MaxBlockBytes;
      _blockBuffer = new byte[_maxBytesPerBlock];
      _logger = logger;
      _canSeek = false;

      InitMode(mode);
      if (mode == Mode.Read)
      {
        LoadSize();
      }
    }

    /// <summary>
    /// FetchAttributes is needed before Properties.Length holds the blob size. Storage failures are
    /// logged and rethrown as a plain Exception.
    /// </summary>
    private void LoadSize()
    {
      try
      {
        if (_cloudBlockBlob.Exists())
        {
          _cloudBlockBlob.FetchAttributes();
          _fileSize = _cloudBlockBlob.Properties.Length;
        }
        else
        {
          string msg = "AzureFileHeaderStream: Couldn't find blob " + _cloudBlockBlob.Name + ".";
          _logger.LogMessage(LogLev.Error, msg);
          throw new Exception(msg);
        }
      }
      catch (StorageException ex)
      {
        string msg = "AzureFileHeaderStream.LoadSize: Storage exception occurred " + _cloudBlockBlob.Name + ": " + ex.Message;
        _logger.LogMessage(LogLev.Error, msg);
        throw new Exception(msg);
      }
    }

    private void InitMode(Mode mode)
    {
      _mode = mode;
      _canRead = mode == Mode.Read;
      _canWrite = mode == Mode.Write;
    }
    #endregion

    #region Overrides

    /// <summary>
    /// The header id is created and listed on the first call only. It comes before every data block
    /// if this runs before any block upload starts, and later calls put content under the same id.
    /// The upload is synchronous, unlike data blocks.
    /// </summary>
    public override void WriteHeader(byte[] header)
    {
      if (string.IsNullOrEmpty(_headerBlockId))
      {
        _headerBlockId = CreateNewBlockId();
        _blockIds.Add(_headerBlockId);
      }

      try
      {
        _cloudBlockBlob.PutBlock(_headerBlockId, new MemoryStream(header), null);
      }
      catch (StorageException ex)
      {
        string msg = "AzureFileHeaderStream.WriteHeader: Storage exception occurred " + _headerBlockId + ": " + ex.Message;
        _logger.LogMessage(LogLev.Error, msg);
        throw new Exception(msg);
      }
    }

    /// <summary>
    /// Runs in write mode only. _uploadFinalized is set only after PutBlockList succeeds, so a
    /// failed commit leaves a later Close free to try again.
    /// </summary>
    public override void Close()
    {
      if (_mode == Mode.Write && !_uploadFinalized)
      {
        Flush();
        Task.WhenAll(_uploadTasks).Wait(TASK_WAIT_MS);

        try
        {
          _cloudBlockBlob.PutBlockList(_blockIds);
        }
        catch (StorageException ex)
        {
          string msg = "AzureFileHeaderStream." + nameof(Close) + ": Storage exception occurred " + _blockIds + ": " + ex.Message;
          _logger.LogMessage(LogLev.Error, msg);
          throw new Exception(msg);
        }
        _uploadFinalized = true;
      }
    }

    /// <summary>
    /// Returns at most what remains in the active buffer, so one call never spans two blocks.
    /// Example with 4-byte blocks, a 6-byte blob and count 3: the first call downloads bytes 0–3
    /// and returns 3. The second call sees 1 byte left, prefetches from offset 3+1=4 and returns 1.
    /// The third call waits, swaps in 2 bytes and returns them.
    /// </summary>
    public override int Read(byte[] buffer, int offset, int count)
    {
      if (_readByteCount >= _fileSize)
      {
        // At or past EOF; nothing to do
        return 0;
      }

      // Bytes still unread in the active buffer. Adding them to _readByteCount gives the offset
      // where the next block starts.
      int bytesToRead = _blockBufferByteCount - _blockBufferReadCount;
      if (_bufferingTask == null)
        _bufferingTask = DownloadNextBlock(_readByteCount + bytesToRead);
      // Active buffer drained, so the call blocks until the prefetched block is ready.
      if (bytesToRead <= 0)
      {
        if (_bufferingTask.Wait(TASK_WAIT_MS) == true)
        {
          _blockBuffer2ByteCount = _bufferingTask.Result;
          // The swap makes the drained buffer the next download target, so no buffer is allocated
          // after the first download.
          byte[] tempBuf = _blockBuffer;
          _blockBuffer = _blockBuffer2;
          _blockBuffer2 = tempBuf;
          _blockBufferByteCount = _blockBuffer2ByteCount;
          _blockBufferReadCount = 0;
          bytesToRead = _blockBufferByteCount;
        }
        else
        {
          string msg = "AzureFileHeaderStream: Failed getting next block of data due to timeout. Blob name: " + _cloudBlockBlob.Name;
          _logger.LogMessage(LogLev.Error, msg);
          throw new Exception(msg);
        }
        _bufferingTask = null;
      }

      int numBytesToCopy = Math.Min(bytesToRead, count);
      Array.Copy(_blockBuffer, _blockBufferReadCount, buffer, offset, numBytesToCopy);
      _readByteCount += numBytesToCopy;
      _blockBufferReadCount += numBytesToCopy;
      return numBytesToCopy;
    }

    /// <summary>
    /// Always requests a full block from readOffset. The task's result is the number of bytes
    /// actually placed in _blockBuffer2, which is fewer near the end of the blob.
    /// </summary>
    private Task<int> DownloadNextBlock(long readOffset)
    {
      if (_blockBuffer2 == null)
      {
        _blockBuffer2 = new byte[_maxBytesPerBlock];
      }

      try
      {
        return _cloudBlockBlob.DownloadRangeToByteArrayAsync(_blockBuffer2, 0, readOffset, _maxBytesPerBlock);
      }
      catch (StorageException ex)
      {
        string msg = "AzureFileHeaderStream." + nameof(DownloadNextBlock) + ": Storage exception occurred " + _blockBuffer2 + ": " + ex.Message;
        _logger.LogMessage(LogLev.Error, msg);
        throw new Exception(msg);
      }
    }

    /// <summary>
    /// Example with 4-byte blocks, an empty buffer and count 10: two full blocks are uploaded and 2
    /// bytes stay buffered for a later Write or Flush. Resetting the count and reusing _blockBuffer
    /// is possible because WriteBlock copies the bytes first.
    /// </summary>
    public override void Write(byte[] buffer, int offset, int count)
    {
      int bytesWritten = 0;

      while (bytesWritten < count)
      {
        int freeSpaceInBuffer = _maxBytesPerBlock - _blockBufferByteCount;
        int numBytesToCopy = count - bytesWritten;
        int numBytesThisIteration = Math.Min(freeSpaceInBuffer, numBytesToCopy);
        int srcIndex = offset + bytesWritten;
        Array.Copy(buffer, srcIndex, _blockBuffer, _blockBufferByteCount, numBytesThisIteration);
        bytesWritten += numBytesThisIteration;
        _blockBufferByteCount += numBytesThisIteration;
        if (_blockBufferByteCount == _maxBytesPerBlock)
        {
          // Blocks while three uploads are still holding permits.
          if (_uploadTaskSemaphore.Wait(TASK_WAIT_MS))
          {
            Task uploadTask = WriteBlock();
            if (uploadTask != null)
            {
              Interlocked.Increment(ref _numUploadTasks);
              // Runs whether the upload succeeded or failed, so a failed upload still frees its
              // permit.
              uploadTask.ContinueWith(t => { _uploadTaskSemaphore.Release(); Interlocked.Decrement(ref _numUploadTasks); });
              _uploadTasks.Add(uploadTask);
              _blockBufferByteCount = 0;
            }
          }
          else
          {
            _logger.LogMessage(LogLev.Error, "Timed out waiting for blocks to upload.");
            throw new Exception("Timed out waiting for blocks to upload.");
          }
        }
      }
    }

    /// <summary>
    /// Takes a permit before uploading the partial buffer. When nothing is buffered, WriteBlock
    /// returns null and the permit is handed straight back.
    /// </summary>
    public override void Flush()
    {
      if (_uploadTaskSemaphore.Wait(TASK_WAIT_MS))
      {
        Task uploadTask = WriteBlock();
        if (uploadTask != null)
        {
          Interlocked.Increment(ref _numUploadTasks);
          uploadTask?.ContinueWith(t => { _uploadTaskSemaphore.Release(); Interlocked.Decrement(ref _numUploadTasks); });
          _blockBuffer = new byte[_maxBytesPerBlock];
          _blockBufferByteCount = 0;
          _uploadTasks.Add(uploadTask);
        }
        else
        {
          _uploadTaskSemaphore.Release();
        }
      }
      else
      {
        _logger.LogMessage(LogLev.Error, "Timed out waiting for blocks to upload.");
        throw new Exception("Timed out waiting for blocks to upload.");
      }
    }

    public override bool CanRead
    {
      get
      {
        return _canRead;
      }
    }

    public override bool CanSeek
    {
      get
      {
        return _canSeek;
      }
    }

    public override bool CanWrite
    {
      get
      {
        return _canWrite;
      }
    }

    [CLSCompliant(false)]
    public static AzureFileHeaderStream OpenRead(AzureBlobSettings settings, CloudBlockBlob blob, ILogger logger)
    {
      return new AzureFileHeaderStream(settings, blob, Mode.Read, logger);
    }

    [CLSCompliant(false)]
    public static AzureFileHeaderStream OpenWrite(AzureBlobSettings settings, CloudBlockBlob blob, ILogger logger)
    {
      return new AzureFileHeaderStream(settings, blob, Mode.Write, logger);
    }
    #endregion

    #region Private methods
    /// <summary>
    /// Sixteen GUID bytes always encode to 24 Base64 characters, so every block id of a blob has
    /// the same length.
    /// </summary>
    private string CreateNewBlockId()
    {
      return Convert.ToBase64String(Guid.NewGuid().ToByteArray());
    }

    /// <summary>
    /// Returns null when the buffer is empty. A new id is appended to _blockIds as the upload
    /// starts, so listed order follows write order. The catch sees only errors raised while
    /// starting the call; upload failures travel in the returned task.
    /// </summary>
    private Task WriteBlock()
    {
      if (_blockBufferByteCount <= 0)
      {
        return null;
      }
      MemoryStream ms;
      // Create a new MemoryStream from the new byte array
      // so that we can fill the buffer completely for each
      // call to PutBlockAsync
      if (_blockBufferByteCount == _maxBytesPerBlock)
      {
        byte[] rawData = new byte[_blockBufferByteCount];
        Buffer.BlockCopy(_blockBuffer, 0, rawData, 0, _blockBufferByteCount);
        ms = new MemoryStream(rawData);
      }
      else
      {
        ms = new MemoryStream(_blockBuffer.Take(_blockBufferByteCount).ToArray());
      }
      string id;
      if (string.IsNullOrEmpty(_nextId))
      {
        // ID hasn't been fetched yet.
        id = CreateNewBlockId();
        _blockIds.Add(id);
      }
      else
      {
        id = _nextId;
        _nextId = null;
      }
      try
      {
        return _cloudBlockBlob.PutBlockAsync(id, ms, null);
      }
      catch (StorageException ex)
      {
        string msg = "AzureFileHeaderStream." + nameof(WriteBlock) + ": Storage exception occurred " + id + ": " + ex.Message;
        _logger.LogMessage(LogLev.Error, msg);
        throw new Exception(msg);
      }
    }

    #endregion

    /// <summary>
    /// The blob size loaded in read mode; 0 for writers.
    /// </summary>
    public override long Length
    {
      get { return _fileSize; }
    }

    public override long Position
    {
      get
      {
        throw new NotSupportedException();
      }
      set
      {
        throw new NotSupportedException();
      }
    }

    public override long Seek(long offset, SeekOrigin origin)
    {
      throw new NotSupportedException();
    }

    public override void SetLength(long value)
    {
      throw new NotSupportedException();
    }

    /// <summary>
    /// Reserves and lists an id for any buffered bytes, so the serialized list already names the
    /// block that WriteBlock will later upload under _nextId. The check on _nextId keeps repeat
    /// calls from adding a second id.
    /// </summary>
    public override void AddObjectData(System.Runtime.Serialization.SerializationInfo info)
    {
      if (_blockBufferByteCount > 0 && string.IsNullOrEmpty(_nextId))
      {
        _nextId = CreateNewBlockId();
        _blockIds.Add(_nextId);
      }
      info.AddValue("blockIds", _blockIds);
      info.AddValue("headerBlockId", _headerBlockId);
    }

    /// <summary>
    /// Replaces only the id list and the header id; buffer contents and counts are left as they
    /// are.
    /// </summary>
    public override void SetObjectData(System.Runtime.Serialization.SerializationInfo info)
    {
      _blockIds = (List<string>)info.GetValue("blockIds", typeof(List<string>));
      _headerBlockId = info.GetString("headerBlockId");
    }
  }
}
