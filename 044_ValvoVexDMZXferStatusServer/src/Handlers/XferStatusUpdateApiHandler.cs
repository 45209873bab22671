using System;
using System.Globalization;
using System.IO;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer.Contracts;
using ValvoVex.DMZ.XferStatusServer.Infrastructure;
using ValvoVex.XferStatusServer.StatusApi;

namespace ValvoVex.DMZ.XferStatusServer.Handlers
{
    /// <summary>
    /// Implements interface XferStatusUpdateAPI.
    /// </summary>
    /// <remarks>
    /// Methods in this class typically forgiving in a sense that any errors produce log entry but do not throw exceptions.
    /// The idea is that sceduled reports coming from DMZ should not break because of errors. They should be logged, though.
    /// </remarks>
    public class XferStatusUpdateApiHandler : XferStatusUpdateAPI.Iface
    {
        private readonly ITransfersManager _transfersManager;
        private readonly ILogger _logger;
        private readonly IClock _clock;

        public XferStatusUpdateApiHandler(ITransfersManager transfersManager, ILogger logger, IClock clock)
        {
            _transfersManager = transfersManager;
            _logger = logger;
            _clock = clock;
        }

        /// <summary>
        /// Add a new live transfer data into the collection.
        /// </summary>
        public void InitXferStatus(XferStatusInitThrift status)
        {
            // The parsed start time is kept as DateTime.ToBinary, so the name's "String" does not
            // mean it holds text.
            long timeStartedString;
            // An unparsable start time drops the whole record instead of throwing, so later
            // updates for this id find nothing and only log a warning.
            if (!TryNormalizeTime(status.TimeStarted, out timeStartedString))
            {
                _logger.Error($"{nameof(InitXferStatus)}: Unnable to init status record with id:{status.XferId}. Provided time string cannot be parsed. Invalid string: \"{status.TimeStarted}\"");
                return;
            }

            // Derived before the DTO is built; a null FolderPath throws here, since GetFolderName
            // calls LastIndexOfAny on it.
            string folderName = GetFolderName(status.FolderPath);

            var s = new XferStatusDto(
                status.XferId,                              // XferId
                _clock.Ticks,                               // TickCount
                status.NodeNum,                             // NodeNum                      
                status.ModuleName,                          // ModuleName
                status.Direction,                            // Direction
                status.OrgId,                               // OrgId
                status.UserId,                              // UserId
                status.UserLoginName,                       // UserLoginName
                status.UserRealName,                        // UserRealName
                status.UserIP,                              // UserIP
                timeStartedString,                          // TimeStarted
                status.ResumedAtBytes,                      // ResumedAtBytes
                0,                                          // CurrentBytes
                status.TotalBytes,                          // TotalBytes
                status.FileId,                              // FileId
                status.Filename,                            // Filename
                status.FolderId,                            // FolderId
                folderName,                                 // FolderName
                status.FolderPath,                          // FolderPath
                status.FolderType,                          // FolderType
                0,                                          // TimeEnded
                TransferStatusEnum.Active, // Start with ACTIVE state.
                status.AgentBrand,                          // AgentBrand
                status.AgentVersion,                        // AgentVersion
                false                                       // IntegrityVerified
            );

            // Records start Active with zero current bytes and no end time; later calls change
            // them by XferId.
            _transfersManager.AddTransferData(s);

            _logger.Debug($"{nameof(InitXferStatus)}: added {status}");
        }

        /// <summary>
        /// Update a live transfer data with the current byte count.
        /// </summary>
        public void UpdateXferStatus(long xferId, long currentBytes)
        {
            _logger.Debug($"{nameof(UpdateXferStatus)}: for id {xferId} got currentBytes {currentBytes}");

            // A null result means the id is unknown, for example because its init was rejected
            // over a bad time; this is logged, not thrown.
            if (_transfersManager.UpdateTransferData(xferId, _clock.Ticks, currentBytes) == null)
            {
                _logger.Warning($"{nameof(UpdateXferStatus)}: Cannot find transfer status for xferId {xferId}");
            }
        }

        /// <summary>
        /// Complete a live transfer data.
        /// </summary>
        public void CompleteXferStatus(long xferId)
        {
            _logger.Debug($"{nameof(CompleteXferStatus)}: for id {xferId}");

            // The result is ignored, so completing an unknown id leaves no log entry here.
            _transfersManager.CompleteTransfer(xferId, _clock.Ticks);
        }

        /// <summary>
        /// Move transfer data from LiveTransfers to HistTransfers.
        /// </summary>
        public void EndXferStatus(long xferId, string timeEnded, int errorCode, string statusMessage, bool integrityVerified)
        {
            long normalizedTime;
            // Unlike init, a bad end time does not drop the call, because losing the end would
            // leave the transfer live.
            if (!TryNormalizeTime(timeEnded, out normalizedTime))
            {
                _logger.Error($"{nameof(EndXferStatus)}: Unable to recognize end time for transfer with id:{xferId}. Provided time string cannot be parsed. Defaulting to DateTime.Now. Invalid string: \"{timeEnded}\"");
                // Falls back to local now in the same ToBinary form, so stored end times stay one
                // encoding.
                normalizedTime = _clock.Now.ToBinary();
            }

            _transfersManager.EndTransfer(xferId, normalizedTime, errorCode, statusMessage, integrityVerified);

            _logger.Debug($"{nameof(EndXferStatus)}: end transfer id {xferId}. timeEnded={timeEnded}; errorCode={errorCode}; statusMessage={statusMessage}; integrityVerified={integrityVerified}");
        }

        /// <summary>
        /// Convert string represent a datetime to binary representation.
        /// </summary>
        private static bool TryNormalizeTime(string timeStarted, out long normalizedTime)
        {
            DateTime time;
            // InvariantCulture makes parsing independent of the server's locale; with
            // DateTimeStyles.None a string without an offset keeps Kind Unspecified, and ToBinary
            // records that Kind.
            if (DateTime.TryParse(timeStarted, CultureInfo.InvariantCulture, DateTimeStyles.None, out time))
            {
                normalizedTime = time.ToBinary();
                return true;
            }

            // Zero is only a placeholder; callers must check the return value and never store it
            // as a real time.
            normalizedTime = 0;
            return false;
        }

        /// <summary>
        /// Take the part of the path after the last directory separator, unless that part is blank.
        /// </summary>
        private static string GetFolderName(string folderPath)
        {
            var normalizedFolderName = folderPath;

            // Both separator kinds are checked, so "a/b\\c" yields "c".
            int indexOfLastSlash = folderPath.LastIndexOfAny(new[] { Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar });

            if (indexOfLastSlash != -1)
            {
                var folderWithoutSlashesAtTheBeginning = folderPath.Substring(indexOfLastSlash + 1);

                // A trailing separator gives a blank tail, so "data/in/" returns the full path
                // rather than an empty name.
                if (folderWithoutSlashesAtTheBeginning.Trim() != string.Empty)
                {
                    normalizedFolderName = folderWithoutSlashesAtTheBeginning;
                }
            }

            return normalizedFolderName;
        }
    }
}
